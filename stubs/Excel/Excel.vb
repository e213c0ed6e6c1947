' Stand-in for Microsoft Excel, which the plug-in drives through COM: neither Excel nor COM is here, so
' the members that ExcelPlugin.vb calls hand the workbook work to ClosedXML. Charts are drawn as
' plain pictures with System.Drawing, not as Excel renders them.

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks(Me)
    Public Property DisplayAlerts As Boolean = True

    ' Closes the workbooks that it opened; unsaved changes are dropped.
    Public Sub Quit()
        For Each book In Workbooks
            book.Book.Dispose()
        Next
        Workbooks.Clear()
    End Sub
End Class

Public Class Workbooks
    Inherits List(Of Workbook)
    Private ReadOnly application As Application

    Friend Sub New(application As Application)
        Me.application = application
    End Sub

    Public Function Open(fileName As String) As Workbook
        Dim book As New Workbook(application, New XLWorkbook(fileName))
        Add(book)
        Return book
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Book As XLWorkbook

    Friend Sub New(parent As Application, book As XLWorkbook)
        Me.Parent = parent
        Me.Book = book
        Worksheets = New Sheets()
        Worksheets.AddRange(book.Worksheets.Select(Function(sheet) New Worksheet(sheet)))
    End Sub

    Public ReadOnly Property Parent As Application
    Public ReadOnly Property Worksheets As Sheets

    Public Sub Save()
        Book.Save()
    End Sub
End Class

' The workbook's sheets, numbered from 1.
Public Class Sheets
    Inherits List(Of Worksheet)

    Default Public Shadows ReadOnly Property Item(index As Integer) As Worksheet
        Get
            Return MyBase.Item(index - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private ReadOnly sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        Me.sheet = sheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return sheet.Name
        End Get
    End Property

    Public Function Range(address As String) As Range
        Return New Range(sheet.Range(address))
    End Function

    Public Function ChartObjects() As ChartObjects
        Return New ChartObjects()
    End Function
End Class

Public Class Range
    Implements IEnumerable
    Private ReadOnly cells As IXLRange

    Friend Sub New(cells As IXLRange)
        Me.cells = cells
    End Sub

    Public Function Resize(rows As Integer, columns As Integer) As Range
        Dim first = cells.RangeAddress.FirstAddress
        Return New Range(cells.Worksheet.Range(first.RowNumber, first.ColumnNumber, first.RowNumber + rows - 1, first.ColumnNumber + columns - 1))
    End Function

    ' A Double becomes a number cell and anything else a text cell.
    Public WriteOnly Property Value2 As Object(,)
        Set(values As Object(,))
            For row = 0 To values.GetLength(0) - 1
                For column = 0 To values.GetLength(1) - 1
                    Dim value = values(row, column)
                    If TypeOf value Is Double Then
                        cells.Cell(row + 1, column + 1).Value = CDbl(value)
                    Else
                        cells.Cell(row + 1, column + 1).Value = CStr(value)
                    End If
                Next
            Next
        End Set
    End Property

    ' "" is General.
    Public WriteOnly Property NumberFormat As String
        Set(format As String)
            If format = "" Then
                cells.Style.NumberFormat.NumberFormatId = 0
            Else
                cells.Style.NumberFormat.Format = format
            End If
        End Set
    End Property

    Public ReadOnly Property Rows As ICollection
        Get
            Return cells.Rows().ToList()
        End Get
    End Property

    Public ReadOnly Property Columns As ICollection
        Get
            Return cells.Columns().ToList()
        End Get
    End Property

    ' row and column count from 1 within the range.
    Default Public ReadOnly Property Item(row As Integer, column As Integer) As Range
        Get
            Return New Range(cells.Cell(row, column).AsRange())
        End Get
    End Property

    Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        For Each cell In cells.Cells()
            Yield New Range(cell.AsRange())
        Next
    End Function

    ' The first cell's value: Nothing when empty, a Double for a number, else its text. A formula
    ' gives its computed value.
    Public ReadOnly Property Value As Object
        Get
            Dim content = cells.FirstCell().Value
            If content.IsBlank Then Return Nothing
            If content.IsNumber Then Return content.GetNumber()
            Return content.ToString()
        End Get
    End Property

    ' The place and size on the sheet, in points.
    Public ReadOnly Property Left As Double
        Get
            Return ColumnsWidth(1, cells.RangeAddress.FirstAddress.ColumnNumber - 1)
        End Get
    End Property

    Public ReadOnly Property Top As Double
        Get
            Return RowsHeight(1, cells.RangeAddress.FirstAddress.RowNumber - 1)
        End Get
    End Property

    Public ReadOnly Property Width As Double
        Get
            Return ColumnsWidth(cells.RangeAddress.FirstAddress.ColumnNumber, cells.RangeAddress.LastAddress.ColumnNumber)
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return RowsHeight(cells.RangeAddress.FirstAddress.RowNumber, cells.RangeAddress.LastAddress.RowNumber)
        End Get
    End Property

    ' A width in characters is 7 pixels each and 5 more, and a pixel is 3/4 of a point.
    Private Function ColumnsWidth(first As Integer, last As Integer) As Double
        Return Enumerable.Range(first, Math.Max(0, last - first + 1)).Sum(Function(column) (cells.Worksheet.Column(column).Width * 7 + 5) * 0.75)
    End Function

    Private Function RowsHeight(first As Integer, last As Integer) As Double
        Return Enumerable.Range(first, Math.Max(0, last - first + 1)).Sum(Function(row) cells.Worksheet.Row(row).Height)
    End Function

    Public Sub CopyPicture(appearance As XlPictureAppearance, format As XlCopyPictureFormat)
        Chart.Clipboard = Me
    End Sub
End Class

Public Enum XlPictureAppearance
    xlScreen = 1
End Enum

Public Enum XlCopyPictureFormat
    xlPicture = -4147
End Enum

Public Class ChartObjects
    Public Function Add(left As Double, top As Double, width As Double, height As Double) As ChartObject
        Return New ChartObject(New Chart(width, height))
    End Function
End Class

Public Class ChartObject
    Friend Sub New(chart As Chart)
        Me.Chart = chart
    End Sub

    Public ReadOnly Property Chart As Chart

    ' The stand-in keeps no chart in the file, so there is nothing to remove.
    Public Sub Delete()
    End Sub
End Class

Public Class Chart
    Friend Shared Clipboard As Range
    Private ReadOnly width, height As Double
    Private picture As Range

    Friend Sub New(width As Double, height As Double)
        Me.width = width
        Me.height = height
    End Sub

    Public Sub Paste()
        picture = Clipboard
    End Sub

    ' Draws the pasted range at the chart's size, each cell a box with its value, and saves a PNG.
    Public Sub Export(fileName As String, filterName As String)
        Using image As New Bitmap(CInt(Math.Ceiling(width)), CInt(Math.Ceiling(height))), graphics = System.Drawing.Graphics.FromImage(image), font As New Font(FontFamily.GenericSansSerif, 8)
            graphics.Clear(Color.White)
            For Each cell As Range In picture
                Dim box As New RectangleF(CSng(cell.Left - picture.Left), CSng(cell.Top - picture.Top), CSng(cell.Width), CSng(cell.Height))
                graphics.DrawRectangle(Pens.LightGray, box.X, box.Y, box.Width, box.Height)
                graphics.DrawString(CStr(cell.Value), font, Brushes.Black, box)
            Next
            image.Save(fileName, Imaging.ImageFormat.Png)
        End Using
    End Sub
End Class
