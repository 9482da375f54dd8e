Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions

' STUB: a small replacement for the outside ExpEval library, of which the processors use one call:
' mcCalc.evaluate(expression) on a fee formula. Comparisons of two numbers ("1=1") and the words True and
' False stand for 1 and 0 and bind before the arithmetic, so "1=1 * 2" is 2 and "False * 2" is 0; the
' arithmetic is then computed by System.Data's expression evaluator (DataTable.Compute).
Namespace ExpEval
    Public Class mcCalc
        Private Shared ReadOnly _comparison As New Regex("(-?\d+(?:\.\d+)?)\s*(<>|<=|>=|=|<|>)\s*(-?\d+(?:\.\d+)?)")
        Private Shared ReadOnly _boolean As New Regex("\b(True|False)\b", RegexOptions.IgnoreCase)

        Public Function evaluate(expression As String) As Double
            Dim arithmetic = _comparison.Replace(expression, Function(m) If(_Compare(_Number(m.Groups(1).Value), m.Groups(2).Value, _Number(m.Groups(3).Value)), "1", "0"))
            arithmetic = _boolean.Replace(arithmetic, Function(m) If(m.Value.Equals("True", StringComparison.OrdinalIgnoreCase), "1", "0"))
            Using table As New DataTable()
                table.Locale = CultureInfo.InvariantCulture
                Return Convert.ToDouble(table.Compute(arithmetic, String.Empty), CultureInfo.InvariantCulture)
            End Using
        End Function

        Private Shared Function _Number(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function _Compare(left As Double, op As String, right As Double) As Boolean
            Select Case op
                Case "=" : Return left = right
                Case "<>" : Return left <> right
                Case "<" : Return left < right
                Case ">" : Return left > right
                Case "<=" : Return left <= right
                Case Else : Return left >= right
            End Select
        End Function
    End Class
End Namespace
