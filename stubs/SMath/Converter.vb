' Stand-in for SMath Studio's Converter: expression text to terms in postfix order and back.
Namespace Math
    Public Class Converter
        ' Numbers (with GlobalParams.DecimalSymbol and an optional exponent), quoted text, names, and
        ' any other single character.
        Public Shared Function ToTerms(text As String) As Term()
            Dim number = "\d+(" & Regex.Escape(Manager.GlobalParams.DecimalSymbol) & "\d+)?([eE][+-]?\d+)?"
            Dim tokens = Regex.Matches(text, number & "|""[^""]*""|[\p{L}_][\p{L}\p{N}_]*|\S").Cast(Of Match).Select(Function(m) m.Value).ToArray()
            Return New Parser(tokens).Terms.ToArray()
        End Function

        ' Text keeps its quotes, a call is name(a,b,...), and each operation stands in parentheses.
        Public Shared Function ToStringStandard(terms As Term()) As String
            Dim stack As New Stack(Of String)
            For Each term In terms
                Dim args = Pop(stack, term.ChildCount)
                If term.Type = TermType.Function Then
                    stack.Push(term.Text & "(" & String.Join(",", args) & ")")
                ElseIf term.Type = TermType.Operator Then
                    stack.Push("(" & If(args.Length = 1, term.Text, "") & String.Join(term.Text, args) & ")")
                Else
                    stack.Push(term.Text)
                End If
            Next
            Return String.Join("", stack.Reverse())
        End Function

        Friend Shared Function Pop(Of T)(stack As Stack(Of T), count As Integer) As T()
            Dim items(count - 1) As T
            For i = count - 1 To 0 Step -1
                items(i) = stack.Pop()
            Next
            Return items
        End Function

        Friend Shared Function ToNumber(term As Term, ByRef value As Double) As Boolean
            Return term.Type = TermType.Operand AndAlso Regex.IsMatch(term.Text, "^-?\d") AndAlso
                Double.TryParse(term.Text.Replace(Manager.GlobalParams.DecimalSymbol, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function

        Friend Shared Function FromNumber(value As Double) As Term
            Return New Term(value.ToString(CultureInfo.InvariantCulture).Replace("."c, Manager.GlobalParams.DecimalSymbol), TermType.Operand, 0)
        End Function

        ' Sums of products of unary minus, powers and primaries: numbers, text, names, calls
        ' name(a, b, ...) and parenthesised expressions.
        Private Class Parser
            Private ReadOnly tokens As String()
            Private position As Integer
            Public ReadOnly Terms As New List(Of Term)

            Public Sub New(tokens As String())
                Me.tokens = tokens
                Expression(0)
                If position < tokens.Length Then Throw New FormatException("Unexpected " & tokens(position))
            End Sub

            Private Function Peek() As String
                Return If(position < tokens.Length, tokens(position), "")
            End Function

            Private Sub Expect(token As String)
                If Peek() <> token Then Throw New FormatException("Expected " & token)
                position += 1
            End Sub

            Private Sub Expression(level As Integer)
                If level = 2 Then
                    Unary()
                    Return
                End If
                Expression(level + 1)
                While Peek().Length = 1 AndAlso {"+-", "*/"}(level).Contains(Peek())
                    Dim op = Peek()
                    position += 1
                    Expression(level + 1)
                    Terms.Add(New Term(op, TermType.Operator, 2))
                End While
            End Sub

            Private Sub Unary()
                If Peek() = "-" Then
                    position += 1
                    Unary()
                    Terms.Add(New Term("-", TermType.Operator, 1))
                    Return
                End If
                Primary()
                If Peek() = "^" Then
                    position += 1
                    Unary()
                    Terms.Add(New Term("^", TermType.Operator, 2))
                End If
            End Sub

            Private Sub Primary()
                Dim token = Peek()
                position += 1
                If token = "(" Then
                    Expression(0)
                    Expect(")")
                ElseIf Regex.IsMatch(token, "^[\p{L}_]") AndAlso Peek() = "(" Then
                    position += 1
                    Dim count = 0
                    If Peek() <> ")" Then
                        Do
                            Expression(0)
                            count += 1
                            If Peek() <> "," Then Exit Do
                            position += 1
                        Loop
                    End If
                    Expect(")")
                    Terms.Add(New Term(token, TermType.Function, count))
                ElseIf Regex.IsMatch(token, "^(\w|"".*""$)") Then
                    Terms.Add(New Term(token, TermType.Operand, 0))
                Else
                    Throw New FormatException("Unexpected " & If(token = "", "end", token))
                End If
            End Sub
        End Class
    End Class
End Namespace
