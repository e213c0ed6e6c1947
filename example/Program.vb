' The start: does SMath Studio's part for the plug-in. Each command-line argument is one worksheet
' line: name:=expression stores a value, anything else is evaluated by the plug-in.
Public Module Program
    Public Sub Main(lines As String())
        Dim plugin As New ExcelPlugin()
        plugin.Initialize()
        If lines.Length = 0 Then
            For Each info In plugin.TermsHandled
                Console.WriteLine(info.Text & ": " & info.Description)
            Next
            For Each dependence In plugin.Dependences
                Console.WriteLine("Depends on " & dependence.Title & " " & dependence.Version.ToString() & " " & dependence.Guid.ToString())
            Next
        End If
        Dim store As New Store()
        For Each line In lines
            Dim assignment = line.IndexOf(":=")
            If assignment > 0 Then
                store(line.Substring(0, assignment).Trim()) = Decision.Preprocessing(Converter.ToTerms(line.Substring(assignment + 2)), store)
                Continue For
            End If
            Dim result As Term() = Nothing
            Try
                Dim terms = Converter.ToTerms(line)
                If plugin.ExpressionEvaluation(terms.Last(), Arguments(terms), store, result) Then
                    Console.WriteLine(line & " = " & Converter.ToStringStandard(result))
                Else
                    Console.WriteLine(line & ": no plug-in function handled it")
                End If
            Catch ex As Exception
                Console.WriteLine(line & ": " & ex.Message)
            End Try
        Next
        plugin.Dispose()
    End Sub

    ' Splits the terms before the root, the last term, into the root's ChildCount arguments, each in
    ' postfix order.
    Public Function Arguments(terms As Term()) As Term()()
        Dim root = terms.Last()
        Dim args(root.ChildCount - 1)() As Term
        Dim upTo = terms.Length - 1
        For i = root.ChildCount - 1 To 0 Step -1
            Dim start = upTo, needed = 1
            Do
                start -= 1
                needed += terms(start).ChildCount - 1
            Loop Until needed = 0
            args(i) = terms.Skip(start).Take(upTo - start).ToArray()
            upTo = start
        Next
        Return args
    End Function
End Module
