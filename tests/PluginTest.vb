' Calls the plug-in as the example host does, with f naming a workbook in a temporary folder.
Public MustInherit Class PluginTest
    Implements IDisposable
    Protected ReadOnly Plugin As New ExcelPlugin()
    Protected ReadOnly Store As New Store()
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly FileName As String = Path.Combine(Folder, "book.xlsx")

    Protected Sub New()
        Plugin.Initialize()
        Directory.CreateDirectory(Folder)
        Store("f") = Converter.ToTerms("""" & FileName & """")
    End Sub

    Protected Sub MakeBook(fill As Action(Of XLWorkbook))
        Using book As New XLWorkbook()
            fill(book)
            book.SaveAs(FileName)
        End Using
    End Sub

    ' The result as text, or Nothing where no function of the plug-in handled the line.
    Protected Function Evaluate(line As String) As String
        Dim terms = Converter.ToTerms(line)
        Dim result As Term() = Nothing
        If Not Plugin.ExpressionEvaluation(terms.Last(), Example.Program.Arguments(terms), Store, result) Then Return Nothing
        Return Converter.ToStringStandard(result)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
