''' <summary>
''' Holds the SQL keywords and delimiter characters that SyntaxHighlighterTextBox uses to split run
''' text into words and decide which ones to highlight.
''' </summary>
Friend Class SQLSyntaxProvider

    Public Sub New()

    End Sub

    Public Shared ReadOnly Property IsCaseSensitive As Boolean
        Get
            Return False
        End Get
    End Property
    Public Shared ReadOnly Tags As String() = {"select", "from", "where", "order", "by", "group", "asc", "desc", "and", "or", "not", "null", "sum", "avg", "having", "min", "max", "as", "into", "for", "union", "all", "except", "intersect", "distinct", "top"}
    Public Shared ReadOnly Specials As Char() = ".)([]><:;,".ToCharArray.Concat(New Char() {ChrW(10), ChrW(9)}).ToArray

    Public Shared Function IsKnownTag(tag As String) As Boolean
        If IsCaseSensitive Then Return Tags.Contains(tag)
        ' Because IsCaseSensitive is False, input is lowercased to match the lowercase list, so
        ' "SELECT" and "Select" both count.
        Return Tags.Contains(tag.ToLower)
    End Function

End Class
