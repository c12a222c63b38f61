Imports System.Runtime.Serialization
Imports BridaTor.VM
Imports Xunit

''' <summary>
''' The drawing core's WPF-free rules: the page layout follows the card size, and a cloned undo
''' history is the clone's own.
''' </summary>
Public Class DrawingCoreTests

    ' PrintSettings spaces and places the cards by the drawing's size and the page: changing the
    ' size in place or turning the page must reach them, and a size it no longer holds must not.
    <Fact>
    Public Sub PageSpacingFollowsTheCardSizeInPlace()
        Dim size As New SizeClass(100, 50)
        Dim ps As New PrintSettings With {.PageWidth = 500, .PageHeight = 300, .Columns = 3, .Rows = 2, .DrawingSize = size}
        Dim raised As New List(Of String)
        AddHandler ps.PropertyChanged, Sub(s, e) raised.Add(e.PropertyName)

        size.Width = 120
        size.Height = 100
        Assert.Equal({"SpacingH", "SpacingV", "Items", "SpacingH", "SpacingV", "Items"}, raised)
        Assert.Equal(70.0F, ps.SpacingH)
        Assert.Equal(100.0F, ps.SpacingV)

        ps.DrawingSize = New SizeClass(100, 50)
        raised.Clear()
        size.Width = 10
        Assert.Empty(raised)
        Assert.Equal(100.0F, ps.SpacingH)

        ps.IsLandscape = True
        Assert.Contains("Items", raised)
    End Sub

    ' The Clone command gives the new drawing a copy of the history: undoing in one and
    ' changing a state's bytes must leave the other as it was.
    <Fact>
    Public Sub ClonedHistoryIsIndependent()
        Dim history As New UndoRedoObservableCollection(Of DrawingVM.Memento)
        history.Push(New DrawingVM.Memento With {.Description = "Drawing created", .Data = Compression.Zip("A")})
        history.Push(New DrawingVM.Memento With {.Description = "Name changed", .Data = Compression.Zip("B")})

        Dim copy = DirectCast(history.Clone(), UndoRedoObservableCollection(Of DrawingVM.Memento))
        copy.Undo()
        copy(1).Data(0) = 0

        Assert.Equal(1, history.CurrentIndex)
        Assert.Equal("B", Compression.Unzip(history(1).Data))
        Assert.Equal("Name changed", copy(1).Description)
    End Sub

    ' Objects placed from one toolbox prototype are clones of it: binding one to an expression
    ' must leave the others unbound.
    <Fact>
    Public Sub ClonesKeepTheirOwnExpressionBindings()
        Dim prototype As New Magstripe
        Dim placed = DirectCast(prototype.Clone(), Magstripe)
        placed.ExpressionBindings("Track1") = "[@Name]"

        Assert.Empty(prototype.ExpressionBindings)
        Assert.Empty(DirectCast(prototype.Clone(), Magstripe).ExpressionBindings)
    End Sub

    ' The canvas stacks objects by GlobalZOrder: every object of a higher layer lies above every
    ' object of a lower one, for objects added to a layer and for those of a layer read back from a
    ' file or an undo state.
    <Fact>
    Public Sub ObjectsStackByTheirLayerFirst()
        Dim lower As New Layer With {.ZOrder = 0}
        Dim upper As New Layer With {.ZOrder = 1}
        For i = 1 To 3
            lower.AddDrawingObject(New Magstripe)
        Next
        upper.AddDrawingObject(New Magstripe)
        Assert.True(upper.Children(0).GlobalZOrder > lower.Children.Max(Function(o) o.GlobalZOrder))

        Dim serializer As New DataContractSerializer(GetType(Layer), {GetType(Magstripe)})
        Using stream As New IO.MemoryStream
            serializer.WriteObject(stream, upper)
            stream.Position = 0
            Dim readBack = DirectCast(serializer.ReadObject(stream), Layer)
            Assert.Equal(upper.Children(0).GlobalZOrder, readBack.Children(0).GlobalZOrder)
        End Using
    End Sub

End Class
