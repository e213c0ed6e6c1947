''' <summary>
''' Each test builds a workbook with MakeBook, runs one plug-in call through Evaluate, and checks
''' either the returned text or the file reread with ClosedXML, covering registration, excel_in,
''' excel_out and excel_img.
''' </summary>
Public Class JobTests
    Inherits PluginTest

    <Fact>
    Public Sub RegistersTheFourFunctions()
        Assert.Equal({"excel_in", "excel_out", "excel_IO", "excel_img"}, Plugin.TermsHandled.Select(Function(info) info.Text))
        Assert.Null(Evaluate("sin(1)"))
    End Sub

    <Fact>
    Public Sub ExcelInWritesAMatrixAndSaves()
        MakeBook(Sub(book)
                     book.AddWorksheet("First")
                     book.AddWorksheet("Data")
                 End Sub)
        ' A mat lists cells row by row, then the row and column counts: 1 and "a" fill B2:C2 and 3
        ' and 4 fill B3:C3, as the asserts below check, and "1" reports success.
        Assert.Equal("1", Evaluate("excel_in(f, ""Data"", ""B2"", mat(1,""a"",3,4,2,2))"))
        Using book As New XLWorkbook(FileName)
            Dim sheet = book.Worksheet("Data")
            Assert.Equal(1.0, sheet.Cell("B2").Value.GetNumber())
            Assert.Equal("a", sheet.Cell("C2").Value.GetText())
            Assert.Equal(3.0, sheet.Cell("B3").Value.GetNumber())
            Assert.Equal(4.0, sheet.Cell("C3").Value.GetNumber())
        End Using
    End Sub

    <Fact>
    Public Sub ExcelOutReadsAMatrixOrOneValue()
        MakeBook(Sub(book)
                     Dim sheet = book.AddWorksheet("Sheet1")
                     sheet.Cell("A1").Value = 1
                     sheet.Cell("B1").Value = "x"
                     sheet.Cell("A2").Value = 2.5
                     sheet.Cell("B2").Value = 4
                     sheet.Cell("C2").FormulaA1 = "A2+B2"
                 End Sub)
        ' The values come back in the same order: the empty C1 gives 0, text keeps its quotes,
        ' C2's formula gives its computed 2.5+4=6.5, and 2,3 are the row and column counts.
        Assert.Equal("mat(1,""x"",0,2.5,4,6.5,2,3)", Evaluate("excel_out(f, 1, ""A1:C2"")"))
        Assert.Equal("2.5", Evaluate("excel_out(f, ""Sheet1"", ""A2"")"))
    End Sub

    <Fact>
    Public Sub ExcelImgExportsAPng()
        MakeBook(Sub(book) book.AddWorksheet("Sheet1").Cell("B2").Value = 12)
        Dim picture = Path.Combine(Folder, "range.png")
        Store("p") = Converter.ToTerms("""" & picture & """")
        Assert.Equal("1", Evaluate("excel_img(f, 1, ""A1:B2"", p)"))
        ' Only the first four bytes are compared with the PNG signature, so the picture drawn is
        ' not checked.
        Assert.Equal({&H89, &H50, &H4E, &H47}, File.ReadAllBytes(picture).Take(4).Select(Function(b) CInt(b)))
    End Sub
End Class
