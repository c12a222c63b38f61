' Compares two query schema tables by row count, then requires each row of the other table to
' match some row here on column ID, name, type, nullability, key flag and length.
Partial Public Class dsImport
    Partial Public Class QuerySchemaDataTable

        Public Overloads Function Equals(other As QuerySchemaDataTable) As Boolean Implements IEquatable(Of QuerySchemaDataTable).Equals
            If other Is Nothing Then
                Return False
            ElseIf Count <> other.Count Then
                Return False
            End If
            For Each otherRow As QuerySchemaRow In other
                ' Both lengths must be null or both set, and Length is read only when set.
                If Not Me.Any(Function(r) r.ColumnID = otherRow.ColumnID AndAlso r.Name = otherRow.Name AndAlso r.Type = otherRow.Type AndAlso r.Nullable = otherRow.Nullable AndAlso r.IsLengthNull() = otherRow.IsLengthNull() AndAlso r.IsPrimaryKey = otherRow.IsPrimaryKey AndAlso (r.IsLengthNull() OrElse (Not r.IsLengthNull() AndAlso r.Length = otherRow.Length))) Then
                    Return False
                End If
            Next
            Return True
        End Function

    End Class
End Class
