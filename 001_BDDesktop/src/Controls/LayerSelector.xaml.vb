' Exposes the chosen Layer as a bindable dependency property, which defaults to Nothing, and sets
' it from a button click.
Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM


Namespace Controls
Public Class LayerSelector


    Public Shared ReadOnly ActiveLayerProperty As DependencyProperty _
        = DependencyProperty.Register(NameOf(ActiveLayer), GetType(Layer), GetType(LayerSelector),
                                        New PropertyMetadata(Nothing))

    Property ActiveLayer As Layer
        Get
            Return DirectCast(GetValue(ActiveLayerProperty), Layer)
        End Get
        Set(value As Layer)
            SetValue(ActiveLayerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The casts throw if the sender isn't a Button or its DataContext isn't a Layer; a Nothing
    ''' context clears ActiveLayer.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ActiveLayer = DirectCast(DirectCast(sender, Button).DataContext, Layer)
    End Sub

End Class
End Namespace
