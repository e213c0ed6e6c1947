''' <summary>
''' Checks edge cases against one workbook, rebuilt for each test, whose second sheet Data holds an
''' empty A1, a zero, a text and a small number. The tests show which faults return 0, which throw a
''' fixed message and which go unhandled, and that numbers ignore the current culture.
''' </summary>
Public Class RuleTests
    Inherits PluginTest

    Public Sub New()
        MakeBook(Sub(book)
                     book.AddWorksheet("Sheet1")
                     Dim sheet = book.AddWorksheet("Data")
                     sheet.Cell("B1").Value = 0
                     sheet.Cell("C1").Value = "text"
                     sheet.Cell("D1").Value = 0.000015
                 End Sub)
    End Sub

    <Fact>
    Public Sub SheetIsAnExactNameOrAnIndex()
        Assert.Equal("1", Evaluate("excel_in(f, 2, ""A2"", 7)"))
        Using book As New XLWorkbook(FileName)
            Assert.Equal(7.0, book.Worksheet("Data").Cell("A2").Value.GetNumber())
        End Using
        Dim saved = File.ReadAllBytes(FileName)
        ' The name must match exactly, so "data" fails, and index 3 fails because there are only
        ' two sheets; excel_in returns "0" in both cases and, as the byte comparison shows, saves
        ' nothing.
        Assert.Equal("0", Evaluate("excel_in(f, ""data"", ""A2"", 8)"))
        Assert.Equal("0", Evaluate("excel_in(f, 3, ""A2"", 8)"))
        Assert.Equal(saved, File.ReadAllBytes(FileName))
    End Sub

    <Theory>
    <InlineData("excel_in(book, 1, ""A1"", 1)")>
    <InlineData("excel_out(book, 1, ""A1"")")>
    <InlineData("excel_IO(""no"", ""yes"", book, 1, ""A1"", 1, ""A1"")")>
    <InlineData("excel_img(book, 1, ""A1"", ""range.png"")")>
    <InlineData("excel_img(f, 1, ""A1"", picture)")>
    Public Sub UnquotedPathThrows(line As String)
        ' book and picture have no value in the Store, so they arrive as bare names instead of
        ' quoted paths.
        Assert.Equal("Specify the path to the file", Assert.Throws(Of Exception)(Function() Evaluate(line)).Message)
    End Sub

    <Theory>
    <InlineData("excel_in(""missing.xlsx"", 1, ""A1"", 1)")>
    <InlineData("excel_out(""missing.xlsx"", 1, ""A1"")")>
    <InlineData("excel_img(""missing.xlsx"", 1, ""A1"", ""range.png"")")>
    Public Sub MissingFileThrows(line As String)
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() Evaluate(line)).Message)
    End Sub

    <Theory>
    <InlineData("excel_out(f, ""Nope"", ""A1"")", "No worksheet found by specified name or id.")>
    <InlineData("excel_IO(""no"", ""yes"", f, ""Nope"", ""A1"", 1, ""A1"")", "Unable to write the input value.")>
    Public Sub FailureThrowsItsMessage(line As String, message As String)
        Assert.Equal(message, Assert.Throws(Of Exception)(Function() Evaluate(line)).Message)
    End Sub

    <Theory>
    <InlineData("excel_in(f, 1, ""A1"")")>
    <InlineData("excel_out(f, 1, ""A1"", 1)")>
    <InlineData("excel_IO(""no"", ""yes"", f, 1, ""A1"", 1)")>
    <InlineData("excel_img(f, 1, ""A1"")")>
    Public Sub OtherArgumentCountIsNotHandled(line As String)
        ' One argument too few or too many makes ExpressionEvaluation return False, so the call is
        ' unhandled rather than an error.
        Assert.Null(Evaluate(line))
    End Sub

    <Fact>
    Public Sub ExcelOutReadsEmptyZeroTextAndSmallNumbers()
        ' The empty A1 reads as 0 like B1, text keeps its quotes, and 0.000015 comes back in
        ' exponent form; 1,4 is one row by four columns.
        Assert.Equal("mat(0,0,""text"",1.5E-05,1,4)", Evaluate("excel_out(f, ""Data"", ""A1:D1"")"))
    End Sub

    <Fact>
    Public Sub NumbersKeepTheirPointUnderACommaCulture()
        Dim culture = CultureInfo.CurrentCulture
        ' A culture that writes decimals with a comma must not change how the plug-in writes or
        ' reads numbers.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("1", Evaluate("excel_in(f, 2, ""A2"", mat(1.5,2.25,1,2))"))
            Assert.Equal("1", Evaluate("excel_in(f, 2, ""A3"", 0.5)"))
            Assert.Equal("mat(1.5,2.25,0.5,0,2,2)", Evaluate("excel_out(f, 2, ""A2:B3"")"))
        Finally
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub
End Class
