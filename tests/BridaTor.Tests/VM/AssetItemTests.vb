Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports BridaTor.VM
Imports Xunit

Public Class AssetItemTests

    ' The asset list sizes each saved asset from the rectangles in its file, whose numbers the
    ' serializer writes with a decimal point, also where the culture uses a comma.
    <Fact>
    Public Sub SizeOfASavedAssetReadsInAnyCulture()
        Dim file As String = Path.GetTempFileName()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            IO.File.WriteAllText(file, "<ArrayOfDrawingObject xmlns=""http://schemas.datacontract.org/2004/07/BridaTor.VM"">" &
                                 "<DrawingObject><Location><X>10.5</X><Y>20</Y></Location><Size><Width>100.25</Width><Height>50</Height></Size></DrawingObject>" &
                                 "<DrawingObject><Location><X>50</X><Y>0</Y></Location><Size><Width>30</Width><Height>30</Height></Size></DrawingObject>" &
                                 "</ArrayOfDrawingObject>")
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim asset As New AssetItem(file)
            Assert.Equal(100.25, asset.Size.Width)
            Assert.Equal(70.0, asset.Size.Height)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            IO.File.Delete(file)
        End Try
    End Sub

End Class
