''' <summary>
''' The page setup pane: the active drawing's size and print settings.
''' </summary>
Public Class PageSetupVM
    Inherits ToolVM

    Public Const ToolContentId As String = "PageSetupTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Page Setup")
        ContentId = ToolContentId
    End Sub

    ''' <summary>
    ''' The page's sizes are shown in the unit, so they are read again through Drawing.
    ''' </summary>
    Protected Overrides Sub OnUnitChanged()
        RaisePropertyChanged("Increment")
        RaisePropertyChanged("Drawing")
    End Sub

    ''' <summary>
    ''' One tenth of the current unit, in device-independent units: 9.6 for inches, 3.78 for
    ''' centimetres.
    ''' </summary>
    Public ReadOnly Property Increment As Double
        Get
            Return ViewModelLocator.Main.FromUnits(0.1)
        End Get
    End Property
End Class
