' Observable list seeded with six guide positions, each wrapped in a ValueByRef so a guide's
' position can be changed in place without replacing the list entry.
Imports BridaTor.VM
Imports System.Collections.ObjectModel

Public Class GuidesData
    Inherits ObservableCollection(Of ValueByRef(Of Double))

    Public Sub New()
        MyBase.New()

        Me.Add(New ValueByRef(Of Double)(31.4))
        Me.Add(New ValueByRef(Of Double)(131.1))
        Me.Add(New ValueByRef(Of Double)(321.5))
        Me.Add(New ValueByRef(Of Double)(411.8))
        Me.Add(New ValueByRef(Of Double)(510.1))
        Me.Add(New ValueByRef(Of Double)(531.4))
    End Sub
End Class
