Imports System.Windows
Imports System.Windows.Documents

''' <summary>
''' Base for adorners that draw straight onto their adorned element, added to its adorner layer
''' as they are created. AdornedElement is typed as
''' T, so subclasses read the element's own members (a DesignerCanvas's DataContext, a canvas's
''' points) without casting.
''' </summary>
Public MustInherit Class AdornerBase(Of T As UIElement)
    Inherits Adorner

    Public Sub New(adornedElement As T)
        MyBase.New(adornedElement)
        ' The adorner only draws; clicks pass through to the element below.
        IsHitTestVisible = False
        ' Shown at once, like AdornerBase's ghosts; the owner removes it from the layer when done.
        AdornerLayer.GetAdornerLayer(adornedElement)?.Add(Me)
    End Sub

    Public Shadows ReadOnly Property AdornedElement As T
        Get
            Return DirectCast(MyBase.AdornedElement, T)
        End Get
    End Property
End Class
