Imports BridaTor.VM
Imports Xunit

''' <summary>
''' A change of unit must reach the panes that show lengths in it.
''' </summary>
<Collection("Main status")>
Public Class UnitChangeTests

    ' Page Setup and Duplicate Transform read their lengths again through the converter when the
    ' unit changes; before, they kept the numbers of the old unit.
    <Fact>
    Public Sub PanesReadTheirLengthsAgainInTheNewUnit()
        MainStatus.Install()
        Dim main = ViewModelLocator.Main
        Dim pageSetup As New PageSetupVM(main)
        Dim duplicate As New DuplicateTransformVM(main)
        Dim raised As New List(Of String)
        AddHandler pageSetup.PropertyChanged, Sub(s, e) raised.Add("PageSetup." & e.PropertyName)
        AddHandler duplicate.PropertyChanged, Sub(s, e) raised.Add("Duplicate." & e.PropertyName)
        Try
            main.Unit = Unit.Centimeter
            Assert.Equal({"PageSetup.Increment", "PageSetup.Drawing", "Duplicate.Location", "Duplicate.Size"}, raised)
        Finally
            main.Unit = Unit.Inch
        End Try
    End Sub

End Class
