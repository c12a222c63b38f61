' Highlights SQL keywords in a RichTextBox as the text changes. Each change clears all formatting
' and walks the document to visit each Run, and CheckWordsInRun collects keyword ranges into
' m_tags. Format then paints those ranges blue and bold and empties the list. Word splitting and
' keyword lookup come from SQLSyntaxProvider.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class SyntaxHighlighterTextBox
    Inherits RichTextBox

    ''' <summary>
    ''' CheckWordsInRun fills this list during one scan, and Format empties it at the end of that
    ''' scan.
    ''' </summary>
    Private ReadOnly m_tags As New List(Of TextRange)

    Private Sub TextChangedEventHandler(sender As Object, e As TextChangedEventArgs)
        If Document Is Nothing Then Return

        Dim all As New TextRange(Document.ContentStart, Document.ContentEnd)
        ' Wiping all properties first removes the styling from words that are no longer keywords
        ' after an edit.
        all.ClearAllProperties()

        Dim ptr = Document.ContentStart
        While ptr.CompareTo(Document.ContentEnd) < 0
            ' A position just after an element start whose parent is a Run lies at the start of
            ' that Run's text, so each Run is checked once.
            If ptr.GetPointerContext(LogicalDirection.Backward) = TextPointerContext.ElementStart AndAlso TypeOf ptr.Parent Is Run Then
                CheckWordsInRun(CType(ptr.Parent, Run))
            End If
            ptr = ptr.GetNextContextPosition(LogicalDirection.Forward)
        End While

        Format()
    End Sub

    Private Sub Format()
        ' Detaching the handler stops the property changes below from raising TextChanged and
        ' starting another scan.
        RemoveHandler TextChanged, AddressOf TextChangedEventHandler
        For i As Integer = 0 To m_tags.Count - 1
            Dim range = New TextRange(m_tags(i).Start, m_tags(i).End)
            range.ApplyPropertyValue(TextElement.ForegroundProperty, New SolidColorBrush(Colors.Blue))
            range.ApplyPropertyValue(TextElement.FontWeightProperty, FontWeights.Bold)
        Next
        m_tags.Clear()
        AddHandler TextChanged, AddressOf TextChangedEventHandler
    End Sub

    Private Sub CheckWordsInRun(textRun As Run)
        Dim text = textRun.Text
        Dim wordStart As Integer = 0
        Dim wordEnd As Integer = 0
        For i As Integer = 0 To text.Length - 1
            ' Text inside [ ] or ' ' is jumped over to its closing mark, so a name such as [order]
            ' is not highlighted; a bracket or quote with no closing mark is treated as ordinary
            ' text.
            If text(i) = "["c AndAlso text.IndexOf("]"c, (i + 1)) >= 0 Then
                i = text.IndexOf("]"c, (i + 1))
            End If
            If text(i) = "'"c AndAlso text.IndexOf("'"c, (i + 1)) >= 0 Then
                i = text.IndexOf("'"c, (i + 1))
            End If
            If Char.IsWhiteSpace(text(i)) Or SQLSyntaxProvider.Specials.Contains(text(i)) Then
                If i > 0 AndAlso Not (Char.IsWhiteSpace(text(i - 1)) Or SQLSyntaxProvider.Specials.Contains(text(i - 1))) Then
                    wordEnd = i - 1
                    ' For "select a", i reaches the space at 6, so wordEnd is 5 and the word is
                    ' Substring(0, 6), which is "select".
                    If SQLSyntaxProvider.IsKnownTag(text.Substring(wordStart, wordEnd - wordStart + 1)) Then
                        ' Offsets count characters from the Run's own content start, so wordStart
                        ' and wordEnd + 1 bound exactly the word.
                        Dim range As New TextRange(textRun.ContentStart.GetPositionAtOffset(wordStart, LogicalDirection.Forward), textRun.ContentStart.GetPositionAtOffset(wordEnd + 1, LogicalDirection.Backward))
                        m_tags.Add(range)
                    End If
                End If
                wordStart = i + 1
            End If
        Next
        ' The last word has no delimiter after it, so it is checked here; when the run ends in a
        ' delimiter, the substring is empty and matches no keyword.
        If SQLSyntaxProvider.IsKnownTag(text.Substring(wordStart)) Then
            Dim range As New TextRange(textRun.ContentStart.GetPositionAtOffset(wordStart, LogicalDirection.Forward), textRun.ContentStart.GetPositionAtOffset(text.Length, LogicalDirection.Backward))
            m_tags.Add(range)
        End If

    End Sub
End Class
