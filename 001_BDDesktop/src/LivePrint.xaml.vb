Imports System.Windows.Controls

''' <summary>
''' Interaction logic for LivePrint.xaml
''' </summary>
Partial Public Class LivePrint
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads LivePrint.xaml, and named elements do not exist before it
    ''' runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
