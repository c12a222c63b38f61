Imports System.Windows

''' <summary>
''' Carries the attached IsOppositeFlipSide flag that the flip animation reads: True while the
''' back side of the drawing is shown.
''' </summary>
Public Class FlipSideViewModel
    Inherits DependencyObject

    Public Shared ReadOnly IsOppositeFlipSideProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsOppositeFlipSide", GetType(Boolean), GetType(FlipSideViewModel), New PropertyMetadata(False))

    Public Shared Function GetIsOppositeFlipSide(d As DependencyObject) As Boolean
        Return CBool(d.GetValue(IsOppositeFlipSideProperty))
    End Function

    ''' <summary>
    ''' May be called from any thread: the value is set on the object's own dispatcher.
    ''' </summary>
    Public Shared Sub SetIsOppositeFlipSide(d As DependencyObject, value As Boolean)
        If d.CheckAccess() Then
            d.SetValue(IsOppositeFlipSideProperty, value)
        Else
            d.Dispatcher.BeginInvoke(Sub() d.SetValue(IsOppositeFlipSideProperty, value))
        End If
    End Sub
End Class
