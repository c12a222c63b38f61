Imports System.Text.RegularExpressions
Imports DynamicExpresso

''' <summary>
''' Fills in and evaluates the texts and expression bindings of drawing objects. A variable is
''' written [@Name]: a data column, a live-print variable "name:a,b" (its value is looked up under
''' "name"), or a system variable [@sys:...]. [@sys:PHOTO(n)] is left in place, for the photo of
''' slot n to be filled in afterwards. Expressions are C#-like and are evaluated by DynamicExpresso
''' with the functions of SystemFunctions; variables enter them as string literals.
''' </summary>
Public Class ExpressionEvaluator

    Private Shared ReadOnly VariablePattern As New Regex("\[@(?<name>[^\]]+)\]")

    ''' <summary>
    ''' The functions an expression can call, as they are inserted into an expression box.
    ''' </summary>
    Public Shared ReadOnly Property SystemFunctions As String() = {"UPPER()", "LOWER()", "TRIM()", "LEFT()", "RIGHT()", "MID()", "LEN()", "IIF()"}

    ''' <summary>
    ''' The system variables, as they are inserted into an expression box.
    ''' </summary>
    Public Shared ReadOnly Property SystemVariables As String() = {"[@sys:DATE]", "[@sys:TIME]", "[@sys:PHOTO(1)]"}

    Private Shared ReadOnly Engine As Interpreter = CreateEngine()

    Private Shared Function CreateEngine() As Interpreter
        Dim interpreter As New Interpreter(InterpreterOptions.DefaultCaseInsensitive)
        interpreter.SetFunction("UPPER", New Func(Of String, String)(Function(s) s.ToUpper()))
        interpreter.SetFunction("LOWER", New Func(Of String, String)(Function(s) s.ToLower()))
        interpreter.SetFunction("TRIM", New Func(Of String, String)(Function(s) s.Trim()))
        interpreter.SetFunction("LEFT", New Func(Of String, Integer, String)(Function(s, n) Strings.Left(s, n)))
        interpreter.SetFunction("RIGHT", New Func(Of String, Integer, String)(Function(s, n) Strings.Right(s, n)))
        interpreter.SetFunction("MID", New Func(Of String, Integer, Integer, String)(Function(s, start, n) Strings.Mid(s, start, n)))
        interpreter.SetFunction("LEN", New Func(Of String, Integer)(Function(s) Strings.Len(s)))
        interpreter.SetFunction("IIF", New Func(Of Boolean, Object, Object, Object)(Function(c, a, b) If(c, a, b)))
        Return interpreter
    End Function

    ''' <summary>
    ''' The value of the expression, as text. An expression that does not parse or fails to run is
    ''' taken as plain text: its variables are replaced and the text is returned.
    ''' </summary>
    Public Shared Function EvaluateExpression(expression As String, values As Dictionary(Of String, String)) As String
        If String.IsNullOrEmpty(expression) Then Return expression
        Try
            Return Convert.ToString(Engine.Eval(ReplaceVariables(expression, values, True)))
        Catch ex As Exception
            Return ReplaceVariables(expression, values, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces each variable with its value; an unknown variable gives "". With asLiterals, each
    ''' value is written as a quoted string literal for an expression.
    ''' </summary>
    Public Shared Function ReplaceVariables(text As String, values As Dictionary(Of String, String), asLiterals As Boolean) As String
        If String.IsNullOrEmpty(text) Then Return text
        Return VariablePattern.Replace(text, Function(m)
                                                 Dim name As String = m.Groups("name").Value
                                                 If name.StartsWith("sys:PHOTO(") Then Return m.Value
                                                 Dim value As String = GetValue(name, values)
                                                 If Not asLiterals Then Return value
                                                 Return """" & value.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t") & """"
                                             End Function)
    End Function

    ''' <summary>
    ''' The names inside [@...], in order: "[@First] [@sys:PHOTO(1)]" gives "First" and
    ''' "sys:PHOTO(1)".
    ''' </summary>
    Public Shared Function GetVariables(text As String) As String()
        If String.IsNullOrEmpty(text) Then Return New String() {}
        Return VariablePattern.Matches(text).Cast(Of Match).Select(Function(m) m.Groups("name").Value).ToArray()
    End Function

    Private Shared Function GetValue(name As String, values As Dictionary(Of String, String)) As String
        If name.StartsWith("sys:") Then
            Select Case name.Substring(4).ToUpperInvariant()
                Case "DATE"
                    Return Date.Today.ToString(General.DATE_FORMAT)
                Case "TIME"
                    Return Date.Now.ToString("HH:mm")
                Case Else
                    Return ""
            End Select
        End If
        Dim value As String = Nothing
        If values IsNot Nothing AndAlso (values.TryGetValue(name, value) OrElse (name.Contains(":") AndAlso values.TryGetValue(name.Substring(0, name.IndexOf(":"c)), value))) Then
            Return If(value, "")
        End If
        Return ""
    End Function

End Class
