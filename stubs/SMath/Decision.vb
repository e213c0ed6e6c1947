' Stand-in for SMath Studio's Decision: evaluates terms against the worksheet's variables.
Namespace Math
    Public Class Decision
        ' A name that the store defines gives way to its value, operations on numbers are computed,
        ' a call keeps its name with its arguments evaluated, and anything else stays.
        Public Shared Function Preprocessing(terms As Term(), store As Store) As Term()
            Dim stack As New Stack(Of Term())
            For Each term In terms
                Dim args = Converter.Pop(stack, term.ChildCount)
                Dim numbers(args.Length - 1) As Double
                Dim computed As Double
                If term.Type = TermType.Operand AndAlso store.ContainsKey(term.Text) Then
                    stack.Push(store(term.Text))
                ElseIf term.Type = TermType.Operator AndAlso Enumerable.Range(0, args.Length).All(Function(i) args(i).Length = 1 AndAlso Converter.ToNumber(args(i)(0), numbers(i))) AndAlso Calculate(term.Text, numbers, computed) Then
                    stack.Push({Converter.FromNumber(computed)})
                Else
                    stack.Push(args.SelectMany(Function(a) a).Concat({term}).ToArray())
                End If
            Next
            Return stack.Reverse().SelectMany(Function(a) a).ToArray()
        End Function

        Private Shared Function Calculate(op As String, x As Double(), ByRef value As Double) As Boolean
            Select Case op & x.Length
                Case "-1" : value = -x(0)
                Case "+2" : value = x(0) + x(1)
                Case "-2" : value = x(0) - x(1)
                Case "*2" : value = x(0) * x(1)
                Case "/2" : value = x(0) / x(1)
                Case "^2" : value = x(0) ^ x(1)
                Case Else : Return False
            End Select
            Return True
        End Function
    End Class
End Namespace
