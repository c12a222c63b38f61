Imports BridaTor.VM
Imports Xunit

Public Class ExpressionEvaluatorTests

    ''' <summary>
    ''' The "size" key is lower case. The Path value holds quotes and a backslash, to check that
    ''' values are substituted as plain strings.
    ''' </summary>
    Private Shared ReadOnly Values As New Dictionary(Of String, String) From {{"First", "Ann"}, {"Type", "Staff"}, {"size", "M"}, {"Path", "C:\a ""b"""}}

    <Fact>
    Public Sub ReplacesVariablesAndLeavesPhotos()
        ' "[@size:S,M,L]" is filled from the key before the colon, and a missing variable becomes
        ' empty. "[@sys:PHOTO(2)]" is left in the text for later.
        Assert.Equal("Ann (M) [@sys:PHOTO(2)] .", ExpressionEvaluator.ReplaceVariables("[@First] ([@size:S,M,L]) [@sys:PHOTO(2)] [@Missing].", Values, False))
    End Sub

    <Fact>
    Public Sub EvaluatesExpressionsWithValuesAsStrings()
        Assert.Equal("True", ExpressionEvaluator.EvaluateExpression("[@Type] == ""Staff"" && LEN([@First]) == 3", Values))
        Assert.Equal("ANN!", ExpressionEvaluator.EvaluateExpression("UPPER([@First]) + ""!""", Values))
        ' A value that contains quotes comes back exactly as stored and is not read as expression
        ' syntax.
        Assert.Equal("C:\a ""b""", ExpressionEvaluator.EvaluateExpression("[@Path]", Values))
    End Sub

    <Fact>
    Public Sub TextThatIsNoExpressionComesBackFilledIn()
        Assert.Equal("Hello Ann", ExpressionEvaluator.EvaluateExpression("Hello [@First]", Values))
    End Sub

    <Fact>
    Public Sub ListsVariableNames()
        ' Names come back in the order they appear, keeping everything after "@". Nothing gives an
        ' empty result.
        Assert.Equal({"First", "sys:PHOTO(1)", "size:S,M,L"}, ExpressionEvaluator.GetVariables("[@First] [@sys:PHOTO(1)] x [@size:S,M,L]"))
        Assert.Empty(ExpressionEvaluator.GetVariables(Nothing))
    End Sub
End Class
