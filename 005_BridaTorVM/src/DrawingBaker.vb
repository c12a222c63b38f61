' Turns an editable DrawingVM into a ReadonlyDrawingVM by copying its Size and baking each front
' child and then each back child, in list order, against one data source. The three Bake overloads
' accept a dictionary, a DataRowView or a DataRow. The DataRow form first finds that row's view
' and then proceeds exactly like the DataRowView form. Only Image children are also handed the
' photos array. BakeWithDesignerData uses each child's parameterless Bake and takes no data at
' all.
Imports System.Data
Imports GalaSoft.MvvmLight

Public Class DrawingBaker
    ''' <summary>
    ''' Combines data dictionary with drawing.
    ''' </summary>
    Public Shared Function Bake(dvm As DrawingVM, values As Dictionary(Of String, String), photos As String()) As ReadonlyDrawingVM
        Dim rdvm = New ReadonlyDrawingVM
        rdvm.Size = dvm.Size

        ' A Nothing or empty list is skipped, leaving the result's list as the ReadonlyDrawingVM
        ' constructor created it.
        If dvm.FrontChildren IsNot Nothing AndAlso dvm.FrontChildren.Count > 0 Then
            For Each obj In dvm.FrontChildren
                ' Image is the one child type whose Bake overload takes the photos array. Every
                ' other object goes through its overridable Bake with the data alone.
                If TypeOf obj Is Image Then
                    rdvm.FrontChildren.Add(DirectCast(obj, Image).Bake(values, photos))
                Else
                    rdvm.FrontChildren.Add(obj.Bake(values))
                End If
            Next
        End If

        ' Back children are baked after the front ones, with the same data and photos.
        If dvm.BackChildren IsNot Nothing AndAlso dvm.BackChildren.Count > 0 Then
            For Each obj In dvm.BackChildren
                If TypeOf obj Is Image Then
                    rdvm.BackChildren.Add(DirectCast(obj, Image).Bake(values, photos))
                Else
                    rdvm.BackChildren.Add(obj.Bake(values))
                End If
            Next
        End If
        Return rdvm
    End Function

    ''' <summary>
    ''' This matches the dictionary overload, except that each child receives the row view and turns
    ''' it into values itself.
    ''' </summary>
    Public Shared Function Bake(dvm As DrawingVM, drv As DataRowView, photos As String()) As ReadonlyDrawingVM
        Dim rdvm = New ReadonlyDrawingVM
        rdvm.Size = dvm.Size

        If dvm.FrontChildren IsNot Nothing AndAlso dvm.FrontChildren.Count > 0 Then
            For Each obj In dvm.FrontChildren
                If TypeOf obj Is Image Then
                    rdvm.FrontChildren.Add(DirectCast(obj, Image).Bake(drv, photos))
                Else
                    rdvm.FrontChildren.Add(obj.Bake(drv))
                End If
            Next
        End If

        If dvm.BackChildren IsNot Nothing AndAlso dvm.BackChildren.Count > 0 Then
            For Each obj In dvm.BackChildren
                If TypeOf obj Is Image Then
                    rdvm.BackChildren.Add(DirectCast(obj, Image).Bake(drv, photos))
                Else
                    rdvm.BackChildren.Add(obj.Bake(drv))
                End If
            Next
        End If
        Return rdvm
    End Function

    ''' <summary>
    ''' A caller that holds only a DataRow ends up with the same result as the DataRowView overload,
    ''' once the row's view is found.
    ''' </summary>
    Public Shared Function Bake(dvm As DrawingVM, dr As DataRow, photos As String()) As ReadonlyDrawingVM
        Dim rdvm = New ReadonlyDrawingVM
        rdvm.Size = dvm.Size
        ' The row's own view is found in a fresh view of the table, which neither the sort nor the
        ' filter of the table's DefaultView (a sorted grid column, say) can reorder or hide.
        Dim drv As DataRowView = New DataView(dr.Table).Cast(Of DataRowView)().First(Function(v) v.Row Is dr)

        If dvm.FrontChildren IsNot Nothing AndAlso dvm.FrontChildren.Count > 0 Then
            For Each obj In dvm.FrontChildren
                If TypeOf obj Is Image Then
                    rdvm.FrontChildren.Add(DirectCast(obj, Image).Bake(drv, photos))
                Else
                    rdvm.FrontChildren.Add(obj.Bake(drv))
                End If
            Next
        End If

        If dvm.BackChildren IsNot Nothing AndAlso dvm.BackChildren.Count > 0 Then
            For Each obj In dvm.BackChildren
                If TypeOf obj Is Image Then
                    rdvm.BackChildren.Add(DirectCast(obj, Image).Bake(drv, photos))
                Else
                    rdvm.BackChildren.Add(obj.Bake(drv))
                End If
            Next
        End If
        Return rdvm
    End Function

    ''' <summary>
    ''' No data or photos are passed, so Image children also use the parameterless Bake.
    ''' </summary>
    Public Shared Function BakeWithDesignerData(dvm As DrawingVM) As ReadonlyDrawingVM
        Dim rdvm = New ReadonlyDrawingVM
        rdvm.Size = dvm.Size

        If dvm.FrontChildren IsNot Nothing AndAlso dvm.FrontChildren.Count > 0 Then
            For Each obj In dvm.FrontChildren
                rdvm.FrontChildren.Add(obj.Bake())
            Next
        End If

        If dvm.BackChildren IsNot Nothing AndAlso dvm.BackChildren.Count > 0 Then
            For Each obj In dvm.BackChildren
                rdvm.BackChildren.Add(obj.Bake())
            Next
        End If
        Return rdvm
    End Function
End Class
