' Adds four functions to SMath that work on Excel workbooks: excel_in writes a value or matrix
' into cells, excel_out reads a range back as an SMath matrix, excel_IO writes and then reads in
' one call, and excel_img saves a range as a PNG picture. The host calls ExpressionEvaluation,
' which matches a function term by its name and argument count. It evaluates each argument with
' Decision.Preprocessing, turns it into text and strips the quotes, then passes it to a private
' worker. Each worker either binds to the workbook through its file moniker or starts a new Excel
' instance. It then picks the worksheet by quoted name or by 1-based index, does its work, saves
' if asked, and quits Excel only when quit is "yes". The exact text "yes" switches connect, save
' and quit on; any other text leaves them off.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric
Imports SMath.Math.FunctionsOperatorsAssignments
Imports System.Collections.Generic

''' <summary>
''' Plugin class. Initialize fills the term and dependency tables the host reads, and
''' ExpressionEvaluation does the work.
''' </summary>
Public Class ExcelPlugin
    Implements SMath.Manager.IPluginHandleEvaluation
    Implements SMath.Math.IPluginLowLevelEvaluation

    ''' <summary>
    ''' Filled by Initialize and handed to the host through TermsHandled; it is Nothing before
    ''' Initialize runs.
    ''' </summary>
    Private termInfos As TermInfo()
    ''' <summary>
    ''' Filled by Initialize and returned by Dependences; it is Nothing before Initialize runs.
    ''' </summary>
    Private assemblyInfos As AssemblyInfo()

    ''' <summary>
    ''' Message table read by index. The workers throw entries 2, 3 and 4 for a missing file, a
    ''' missing workbook and a missing worksheet.
    ''' </summary>
    Private lang() As String = { _
                "('fileName', 'sheetName', 'row', 'column') - Imports data from the Excel cell.", _
                "('value', 'fileName', 'sheetName', 'row', 'column') - Exports data to the Excel cell.", _
                "File doesn't exist.", _
                "No data found to read.", _
                "No worksheet found by specified name or id.", _
                "No cell found by specified position." _
            }

    ''' <summary>
    ''' Returns whatever Initialize stored, so the host must call Initialize before reading it.
    ''' </summary>
    ReadOnly Property Dependences() As AssemblyInfo() Implements IPluginBase.Dependences
        Get
            Return assemblyInfos
        End Get
    End Property
    ''' <summary>
    ''' Registers the four function names with their help text. Each gets an empty ArgumentInfo
    ''' array, so argument counts are checked only in ExpressionEvaluation: 4 for excel_in, 3 for
    ''' excel_out, 7 for excel_IO and 4 for excel_img.
    ''' </summary>
    Public Sub Initialize() Implements IPluginBase.Initialize

        termInfos = New TermInfo() { _
            New TermInfo( _
                "excel_in", _
                TermType.Function, _
                "excel_in(filename, sheetname, Input Cell e.i. A1, Input Value)", _
                FunctionSections.Unknown, _
                True, _
                New ArgumentInfo() {} _
            ), _
            New TermInfo( _
                "excel_out", _
                TermType.Function, _
                "excel_out(filename, sheetname, Output Range e.i. A1:A1)", _
                FunctionSections.Unknown, _
                True, _
                New ArgumentInfo() {} _
            ), _
            New TermInfo( _
                "excel_IO", _
                TermType.Function, _
                "excel_IO(connect yes/no, quit yes/no, filename, sheetname, Input Cell e.i. A1, Input Value, Output Range e.i. A1:A1)", _
                FunctionSections.Unknown, _
                True, _
                New ArgumentInfo() {} _
            ), _
            New TermInfo( _
                "excel_img", _
                TermType.Function, _
                "excel_img(filename, sheetname, Output Range e.i. A1:A1, path to png)", _
                FunctionSections.Unknown, _
                True, _
                New ArgumentInfo() {} _
            ) _
        }
        ' Declares the one host assembly this plugin depends on, identified by its GUID.
        assemblyInfos = New AssemblyInfo() { _
            New AssemblyInfo("Smath Studio", New Version(0, 97), New Guid("a37cba83-b69c-4c71-9992-55ff666763bd")) _
            }

    End Sub

    ''' <summary>
    ''' Returns the table built by Initialize, so it is Nothing if Initialize has not run.
    ''' </summary>
    ReadOnly Property TermsHandled() As TermInfo() Implements IPluginHandleEvaluation.TermsHandled
        Get
            Return termInfos
        End Get
    End Property
#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds nothing that needs releasing, so this only records that Dispose ran.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' There is no finalizer work to skip, but the call keeps the standard dispose pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Writes valueIN as a block whose top-left corner is cellIN. It returns "1" on success and "0"
    ''' on any failure inside the Try. A missing file throws before the Try, so that error reaches
    ''' the caller instead.
    ''' </summary>
    Private Function excel_in(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal cellIN As String, ByVal valueIN As Object(,)) As String

        ' This check runs before Excel is touched, so a bad path never starts an Excel instance.
        If (Not (System.IO.File.Exists(fileName))) Then
            Throw New Exception(lang(2))
        End If

        Dim returned As String
        Dim appExcel As Excel.Application = Nothing
        Try
        Dim wb As Excel.Workbook
            ' With connect "yes", BindToMoniker on the file path returns the workbook object, and
            ' its Parent is the Excel application that holds it. Otherwise a new Excel instance
            ' opens the file.
            If connect = "yes" Then
                wb = DirectCast(Marshal.BindToMoniker(fileName), Excel.Workbook)
                appExcel = wb.Parent
            Else


                appExcel = New Excel.Application()
                wb = appExcel.Workbooks.Open(fileName)
            End If


            ' Reports a binding that yields no workbook. Inside this Try the error ends as the "0"
            ' result.
            If (wb Is Nothing) Then
                Throw New Exception(lang(3))
            End If

            Dim excelSheet As Excel.Worksheet = Nothing
            Dim excelCurrentRange As Excel.Range
        Dim nSheet As Int32
            ' A sheet name wrapped in quotes is matched by name with every quote removed.
            ' Otherwise the text must parse as an integer from 1 to the sheet count. "And"
            ' evaluates every operand, and a failed TryParse leaves nSheet at 0, so the range test
            ' fails.
            If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
                For Each sh As Object In wb.Worksheets
                    ' sh is typed Object, so Name is resolved at run time, and the comparison is
                    ' an exact, case-sensitive match.
                    If (sh.Name.Equals(sheetName.Replace("""", ""))) Then
                        excelSheet = sh
                Exit For
                    End If
                Next
        ElseIf Integer.TryParse(sheetName, nSheet) And nSheet > 0 And nSheet <= wb.Worksheets.Count Then
            excelSheet = wb.Worksheets(nSheet)
            End If

            ' Covers a name that matches no sheet, an index out of range, and text that is neither
            ' a quoted name nor an integer.
            If (excelSheet Is Nothing) Then
                Throw New Exception(lang(4))
            End If

        excelCurrentRange = excelSheet.Range(cellIN)

            ' Resize grows the start cell to match the array. For example, cellIN "B2" with a
            ' 3-by-2 valueIN gives B2:C4.
            excelCurrentRange = excelSheet.Range(cellIN).Resize(valueIN.GetLength(0), valueIN.GetLength(1))
            ' Assigning the whole 2-D array writes every cell in one call. Each element lands in
            ' the cell at the same row and column offset.
            excelCurrentRange.Value2 = valueIN
            excelCurrentRange.NumberFormat = ""

            ' The save is requested before Excel is quit, so when both are "yes" the written
            ' values reach the file.
            If save = "yes" Then
                wb.Save()
            End If

            ' Dropping the COM references here means the success path holds nothing after it
            ' returns.
            wb = Nothing
            excelSheet = Nothing
            ' DisplayAlerts is turned off so Quit does not stop at a save prompt. Unsaved changes
            ' are discarded.
            If quit = "yes" Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If
            appExcel = Nothing
            returned = "1"
        Catch all As Exception
            ' The Excel started here, or one that is to be quit anyway, is quit without saving.
            If appExcel IsNot Nothing AndAlso (connect <> "yes" Or quit = "yes") Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If
            ' Failure is reported as text "0"; the exception itself is not passed on.
            returned = "0"
        End Try

        Return returned
    End Function

    ''' <summary>
    ''' Reads every cell of rangeOUT and returns terms for an SMath matrix in postfix order: one
    ''' term group per cell, row by row, then the row count, the column count and a Mat function
    ''' term. Unlike the other workers, it rethrows every failure.
    ''' </summary>
    Private Function excel_out(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String) As List(Of Term)

        If (Not (System.IO.File.Exists(fileName))) Then
            Throw New Exception(lang(2))
        End If

        Dim appExcel As Excel.Application = Nothing
        Try
        Dim wb As Excel.Workbook
            ' The binding is the same as in excel_in: by file moniker when connect is "yes",
            ' otherwise a new Excel that opens the file.
            If connect = "yes" Then
                wb = DirectCast(Marshal.BindToMoniker(fileName), Excel.Workbook)
                appExcel = wb.Parent
            Else

                appExcel = New Excel.Application()
                wb = appExcel.Workbooks.Open(fileName)
            End If

            If (wb Is Nothing) Then
                Throw New Exception(lang(3))
            End If

            Dim excelSheet As Excel.Worksheet = Nothing, excelCurrentRange As Excel.Range
        Dim ContColRange, ContRowRange, nCelle As Integer
        Dim dblVal As String
            Dim stringa As String()
            'write value
        Dim nSheet As Int32
            ' The sheet is chosen by the same rule as in excel_in: a quoted name or a 1-based
            ' index.
            If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
                For Each sh As Object In wb.Worksheets
                    If (sh.Name.Equals(sheetName.Replace("""", ""))) Then
                        excelSheet = sh
                Exit For
                    End If
                Next
        ElseIf Integer.TryParse(sheetName, nSheet) And nSheet > 0 And nSheet <= wb.Worksheets.Count Then
            excelSheet = wb.Worksheets(nSheet)
            End If

            If (excelSheet Is Nothing) Then
                Throw New Exception(lang(4))
            End If

            ' rangeOUT may be a single cell or a rectangular range such as A1:C2.
            excelCurrentRange = excelSheet.Range(rangeOUT)

            ' The dimensions are read before the loop. The matrix shape and the size of the string
            ' buffer both come from them.
            ContColRange = excelCurrentRange.Columns.Count
            ContRowRange = excelCurrentRange.Rows.Count

        ' For A1:C2 this is 3 columns times 2 rows, which gives 6 cells.
        nCelle = ContColRange * ContRowRange
            dblVal = ""
            ' Holds one text form per cell, indexed by iCell in row-major order.
            ReDim stringa(nCelle - 1)
            'Write value
            Dim Icol, Irow As Integer
        Dim CurrentCell As Object
            Dim iCell As Integer
            iCell = 0
        ' The loop variable is not used. The loop only counts to nCelle, and every cell is fetched
        ' by its computed row and column instead.
        For Each CurrentCell In excelCurrentRange

                If (iCell < nCelle) Then

                    ' Cells are read row by row from iCell, whatever order For Each visits them in.
                    ' Example: 3 columns, iCell=5 gives Irow=1, Icol=2, which is cell (2,3).
                    Icol = (iCell - Fix(iCell / ContColRange) * ContColRange)
                    Irow = Fix(iCell / ContColRange)

                    ' The range indexer is 1-based, so the 0-based Irow and Icol are shifted by
                    ' one.
                    Dim tmp As Object = excelCurrentRange(Irow + 1, Icol + 1).Value
                    ' An empty cell gives no value and is written as the number 0.
                    If tmp = Nothing Then
                        stringa(iCell) = "0"
                    ElseIf excelCurrentRange(Irow + 1, Icol + 1).Value.GetType() Is GetType(Double) Then
                        dblVal = CDbl(excelCurrentRange(Irow + 1, Icol + 1).Value).ToString(CultureInfo.InvariantCulture)
                        ' The number is written with a "." whatever the culture. The exponent is
                        ' rewritten into SMath syntax, e.g. 1.5E-05 becomes 1.5*10^-05 (with the
                        ' decimal symbol swapped in).
                        dblVal = dblVal.Replace("."c, GlobalParams.DecimalSymbol)
                        dblVal = dblVal.Replace("E-", "*10^-")
                        dblVal = dblVal.Replace("E+", "*10^")
                        stringa(iCell) = dblVal
                Else
                        ' Any other value, such as text, is turned into text and wrapped in quotes
                        ' so SMath reads it as a string. An empty text becomes 0, the same as an
                        ' empty cell.
                        dblVal = excelCurrentRange(Irow + 1, Icol + 1).Value.ToString
                        If dblVal = "" Then
                            dblVal = "0"
                        Else
                            dblVal = """" & dblVal & """"
                        End If
                        stringa(iCell) = dblVal
                End If

                    iCell += 1
                End If

            Next

            ' Each cell string is parsed into its own terms. The cell groups are appended in the
            ' same row-major order as stringa.
            Dim terms As New List(Of Term)
            For Each s As String In stringa
                terms.AddRange(Converter.ToTerms(s))
            Next

            ' For a 2-row, 3-column range the list ends with the six cell groups, then 2, then 3,
            ' then Mat with 2 + 6 = 8 arguments.
            terms.AddRange(Converter.ToTerms(ContRowRange.ToString))
            terms.AddRange(Converter.ToTerms(ContColRange.ToString))
            terms.Add(New Term(Functions.Mat, TermType.Function, 2 + nCelle))

            ' The caller passes "no" for save in both excel_out and excel_IO, so a plain read
            ' leaves the file unchanged.
            If save = "yes" Then
                wb.Save()
            End If

            wb = Nothing
            excelSheet = Nothing
            If quit = "yes" Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If
            appExcel = Nothing
        ' The terms are returned only after any save and quit have finished.
        Return terms
        Catch all As Exception
            ' Excel is quit only when quit is "yes", even for an instance this call started. The
            ' exception is then rethrown to ExpressionEvaluation.
            If appExcel IsNot Nothing AndAlso quit = "yes" Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Copies rangeOUT as a picture and pastes it into a temporary chart placed over the range. It
    ''' exports that chart to pathOUT as a PNG, then deletes it. It returns "1" on success and "0"
    ''' on any failure inside the Try.
    ''' </summary>
    Private Function excel_img(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String, ByVal pathOUT As String) As String

        If (Not (System.IO.File.Exists(fileName))) Then
            Throw New Exception(lang(2))
        End If

        Dim returned As String
        Dim appExcel As Excel.Application = Nothing
        Try
        Dim wb As Excel.Workbook
            ' The binding is the same as in excel_in: by file moniker when connect is "yes",
            ' otherwise a new Excel that opens the file.
            If connect = "yes" Then
                wb = DirectCast(Marshal.BindToMoniker(fileName), Excel.Workbook)
                appExcel = wb.Parent
            Else

                appExcel = New Excel.Application()
                wb = appExcel.Workbooks.Open(fileName)
            End If

            If (wb Is Nothing) Then
                Throw New Exception(lang(3))
            End If

            Dim excelSheet As Excel.Worksheet = Nothing
            Dim excelCurrentRange As Excel.Range
        Dim nSheet As Int32
            ' The sheet is chosen by the same rule as in excel_in: a quoted name or a 1-based
            ' index.
            If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
                For Each sh As Object In wb.Worksheets
                    If (sh.Name.Equals(sheetName.Replace("""", ""))) Then
                        excelSheet = sh
                Exit For
                    End If
                Next
        ElseIf Integer.TryParse(sheetName, nSheet) And nSheet > 0 And nSheet <= wb.Worksheets.Count Then
            excelSheet = wb.Worksheets(nSheet)
            End If

            If (excelSheet Is Nothing) Then
                Throw New Exception(lang(4))
            End If


            excelCurrentRange = excelSheet.Range(rangeOUT)


            ' nCont counts failed CopyPicture calls. When it reaches 100, the loop throws, so
            ' there are at most 100 attempts. The outer Catch turns that throw into "0".
            Dim nCont As Integer = 0
            Dim nCopy As Boolean = False

            While nCopy = False AndAlso nCont <= 100
                Try
                    ' The picture is copied to the clipboard as it looks on screen. The chart's
                    ' Paste below reads it from there.
                    excelCurrentRange.CopyPicture(Microsoft.Office.Interop.Excel.XlPictureAppearance.xlScreen, Microsoft.Office.Interop.Excel.XlCopyPictureFormat.xlPicture)
                    nCopy = True
                Catch ex As Exception
                    nCont += 1
                End Try

                If nCont = 100 Then
                    Throw New ApplicationException("Unable to copy the selected range.")
                End If
            End While

            Dim ChtObj As Object = excelSheet.ChartObjects()
            ' The chart object takes the range's left, top, width and height, so the pasted
            ' picture fits it one to one.
            Dim ObjChrt As Excel.ChartObject = ChtObj.add(excelCurrentRange.Left, excelCurrentRange.Top, excelCurrentRange.Width, excelCurrentRange.Height)
            Dim CurChart As Excel.Chart = ObjChrt.Chart

            ' This pastes the picture that CopyPicture put on the clipboard into the chart.
            CurChart.Paste()

            ' Export writes the chart with the PNG filter to the exact path given; that path was
            ' checked only for its quotes.
            CurChart.Export(pathOUT, "PNG")
            ' The temporary chart is removed before any save, so a saved workbook does not keep
            ' it.
            ObjChrt.Delete()

            If save = "yes" Then
                wb.Save()
            End If

            wb = Nothing
            excelSheet = Nothing
            If quit = "yes" Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If

            appExcel = Nothing
            returned = "1"
        Catch all As Exception
            ' As in excel_out, Excel is quit on failure only when quit is "yes".
            If appExcel IsNot Nothing AndAlso quit = "yes" Then
                appExcel.DisplayAlerts = False
                appExcel.Quit()
            End If
            returned = "0"
        End Try

        Return returned
    End Function

#Region " Evaluation of external functions "
    ''' <summary>
    ''' The host's entry point for each function term. It returns False for any term that is not one
    ''' of the four names with the expected argument count, so the host can handle that term itself.
    ''' Each argument is evaluated in store, and the evaluated form is written back into args.
    ''' </summary>
    Public Function ExpressionEvaluation( _
            ByVal root As Term, _
            ByVal args As Term()(), _
            ByRef store As Store, _
            ByRef result As Term() _
        ) As Boolean Implements IPluginLowLevelEvaluation.ExpressionEvaluation

        ' Operators, operands and the like are rejected at once.
        If Not (root.Type.Equals(TermType.Function)) Then
            Return False
        End If

        ' With these defaults excel_in opens its own Excel, writes, saves and quits. Only the
        ' returned "1" or "0" tells the user whether it worked.
        If root.Type = TermType.Function And root.Text = "excel_in" And root.ChildCount = 4 Then
            Dim connect As String = "no", quit As String = "yes", save As String = "yes"
            Dim fileName, sheetName, cellIN As String
            Dim valueIN As Object(,)
            Dim value As String
            Dim isMat As Boolean
            Dim valueArray As String()
            Dim oneValue As String


            ' Preprocessing evaluates the argument against the current store, so variables and
            ' expressions can be passed instead of literals.
            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            ' The path must be a quoted string, because "Or" fails if either end lacks a quote.
            ' Substring then strips exactly those two quotes.
            If Not fileName.StartsWith("""") Or Not fileName.EndsWith("""") Then
                Throw New Exception("Specify the path to the file")
            Else
                fileName = fileName.Substring(1, fileName.Length - 2)
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            ' The quotes are kept here on purpose: the worker reads a quoted value as a sheet name
            ' and an unquoted one as an index.
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            cellIN = Converter.ToStringStandard(args(2))
            ' The cell address is used without quotes, such as A1.
            cellIN = cellIN.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            value = Converter.ToStringStandard(args(3))

            ' A matrix argument is turned into text as mat(items,…,rows,cols). Anything else is
            ' treated as one scalar.
            If value.StartsWith("mat(") And value.EndsWith(")") Then
                isMat = True
                ' For example, mat("a",2,1,2) becomes a,2,1,2 after the trailing characters are
                ' trimmed, "mat(" is removed and the quotes are stripped. This yields four items,
                ' with nRow 1 and nCol 2.
                value = value.TrimEnd(""")(".ToCharArray)
                value = value.Remove(0, 4)
                value = value.Replace("""", "")
            Else
                isMat = False
                value = value.Replace("""", "")
            End If

            valueArray = Split(value, ",")
            Dim arrayNumber As Boolean

            If isMat Then
                Dim nCol As Integer
                Dim nRow As Integer
                ' The last two items are the column count and, before it, the row count. They are
                ' not cell values.
                nCol = Integer.Parse(valueArray(valueArray.Length - 1))
                nRow = Integer.Parse(valueArray(valueArray.Length - 2))

                ' Sizes the array to match the matrix before it is filled.
                ReDim valueIN(nRow - 1, nCol - 1)
                Dim i As Integer = 0
                Dim icol, irow As Integer
                Dim oneNumberValue As Double
                For Each oneValue In valueArray
                    ' Stops before the two count items at the end of the list.
                    If (i < valueArray.Length - 2) Then

                        ' As in excel_out, the flat list fills row by row. Example: nCol=2, i=3 gives
                        ' valueIN(1,1).
                        icol = (i - Fix(i / nCol) * nCol)
                        irow = Fix(i / nCol)

                        ' Items that parse as Double (with a ".", whatever the culture) are written
                        ' as numbers and the rest as text.
                        arrayNumber = Double.TryParse(valueArray(i), NumberStyles.Float, CultureInfo.InvariantCulture, oneNumberValue)
                        If arrayNumber Then
                            valueIN(irow, icol) = oneNumberValue
                        Else
                            valueIN(irow, icol) = valueArray(i)
                        End If

                        i += 1
                    End If

                Next
            Else
                ' A scalar becomes a 1-by-1 array taken from the first comma-separated item.
                ReDim valueIN(0, 0)
                Dim oneNumberValue As Double
                arrayNumber = Double.TryParse(valueArray(0), NumberStyles.Float, CultureInfo.InvariantCulture, oneNumberValue)
                If arrayNumber Then
                    valueIN(0, 0) = oneNumberValue
                Else
                    valueIN(0, 0) = valueArray(0)
                End If
            End If

            ' The worker's "1" or "0" is returned as a single operand.
            result = New Term() {New Term(excel_in(connect, save, quit, fileName, sheetName, cellIN, valueIN), TermType.Operand, 0)}
            Return True

        ElseIf root.Text = "excel_out" And root.ChildCount = 3 Then
            ' A plain read opens its own Excel, does not save, and quits when finished.
            Dim connect As String = "no", quit As String = "yes", save As String = "no"
            Dim fileName, sheetName, rangeOUT As String

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            If Not fileName.StartsWith("""") Or Not fileName.EndsWith("""") Then
                Throw New Exception("Specify the path to the file")
            Else
                fileName = fileName.Substring(1, fileName.Length - 2)
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOUT = Converter.ToStringStandard(args(2))
            rangeOUT = rangeOUT.Replace("""", "")

            Dim terms As List(Of Term)
            ' Failures inside excel_out reach the host as exceptions.
            terms = excel_out(connect, save, quit, fileName, sheetName, rangeOUT)
            Dim nCont As Integer
            nCont = terms.Count

            ' A 1-by-1 range whose cell becomes one term gives exactly four terms: the value, 1, 1
            ' and mat. In that case only the value term is returned. Longer lists are evaluated as
            ' a full mat expression.
            If nCont > 4 Then
                result = Decision.Preprocessing(terms.ToArray, store)
            Else
                result = New Term() {terms(0)}
            End If
            Return True

        ElseIf root.Text = "excel_IO" And root.ChildCount = 7 Then
            ' excel_IO never saves, and takes connect and quit from its first two arguments.
            Dim save As String = "no"
            Dim connect, quit, fileOUTname, sheetOUTname, cellIN, rangeOUT, value As String
            Dim valueIN As Object(,)
            Dim isMat As Boolean
            Dim valueArray As String()
            Dim oneValue As String

            args(0) = Decision.Preprocessing(args(0), store)
            connect = Converter.ToStringStandard(args(0))
            ' The quotes are removed so that a quoted yes compares equal to "yes".
            connect = connect.Replace("""", "")

            args(1) = Decision.Preprocessing(args(1), store)
            quit = Converter.ToStringStandard(args(1))
            quit = quit.Replace("""", "")

            args(2) = Decision.Preprocessing(args(2), store)
            fileOUTname = Converter.ToStringStandard(args(2))
            If Not fileOUTname.StartsWith("""") Or Not fileOUTname.EndsWith("""") Then
                Throw New Exception("Specify the path to the file")
            Else
                fileOUTname = fileOUTname.Substring(1, fileOUTname.Length - 2)
            End If

            args(3) = Decision.Preprocessing(args(3), store)
            ' The sheet argument keeps its quotes, so the name-or-index rule in the workers still
            ' applies.
            sheetOUTname = Converter.ToStringStandard(args(3))

            args(4) = Decision.Preprocessing(args(4), store)
            cellIN = Converter.ToStringStandard(args(4))
            cellIN = cellIN.Replace("""", "")

            args(5) = Decision.Preprocessing(args(5), store)
            ' The value argument is parsed below with the same matrix-or-scalar rule as the
            ' excel_in branch.
            value = Converter.ToStringStandard(args(5))

            If value.StartsWith("mat(") And value.EndsWith(")") Then
                isMat = True
                value = value.TrimEnd(""")(".ToCharArray)
                value = value.Remove(0, 4)
                value = value.Replace("""", "")
            Else
                isMat = False
                value = value.Replace("""", "")
            End If

            valueArray = Split(value, ",")
            Dim arrayNumber As Boolean

            If isMat Then
                Dim nCol As Integer
                Dim nRow As Integer
                nCol = Integer.Parse(valueArray(valueArray.Length - 1))
                nRow = Integer.Parse(valueArray(valueArray.Length - 2))

                ReDim valueIN(nRow - 1, nCol - 1)
                Dim i As Integer = 0
                Dim icol, irow As Integer
                Dim oneNumberValue As Double
                For Each oneValue In valueArray
                    If (i < valueArray.Length - 2) Then

                        ' Same row-by-row mapping as in the excel_in branch.
                        icol = (i - Fix(i / nCol) * nCol)
                        irow = Fix(i / nCol)

                        arrayNumber = Double.TryParse(valueArray(i), NumberStyles.Float, CultureInfo.InvariantCulture, oneNumberValue)
                        If arrayNumber Then
                            valueIN(irow, icol) = oneNumberValue
                        Else
                            valueIN(irow, icol) = valueArray(i)
                        End If

                        i += 1
                    End If

                Next
            Else
                ReDim valueIN(0, 0)
                Dim oneNumberValue As Double
                arrayNumber = Double.TryParse(valueArray(0), NumberStyles.Float, CultureInfo.InvariantCulture, oneNumberValue)
                If arrayNumber Then
                    valueIN(0, 0) = oneNumberValue
                Else
                    valueIN(0, 0) = valueArray(0)
                End If

            End If

            ' The output range is read last, just before the two worker calls.
            args(6) = Decision.Preprocessing(args(6), store)
            rangeOUT = Converter.ToStringStandard(args(6))
            rangeOUT = rangeOUT.Replace("""", "")

            'writing of value in
            If excel_in(connect, save, "no", fileOUTname, sheetOUTname, cellIN, valueIN) = "0" Then
                ' excel_in reports failure as "0" instead of throwing, so this turns it into an
                ' error. It was called with quit "no" so that Excel is still running for the read
                ' below.
                Throw New Exception("Unable to write the input value.")
            End If
            'reading of value OUT
            Dim terms As List(Of Term)
            ' The read always connects through the file moniker, reaching the workbook where the
            ' values were just written. The user's quit choice applies only here.
            terms = excel_out("yes", save, quit, fileOUTname, sheetOUTname, rangeOUT)
            Dim nCont As Integer
            nCont = terms.Count

            ' The same single-term rule as in the excel_out branch applies to the result.
            If nCont > 4 Then
                result = Decision.Preprocessing(terms.ToArray, store)
            Else
                result = New Term() {terms(0)}
            End If
            Return True

        ElseIf root.Text = "excel_img" And root.ChildCount = 4 Then
            ' Like excel_out, this opens its own Excel, does not save, and quits when finished.
            Dim connect As String = "no", save As String = "no", quit As String = "yes"
            Dim fileName, sheetName, rangeOUT, pathOUT As String

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            If Not fileName.StartsWith("""") Or Not fileName.EndsWith("""") Then
                Throw New Exception("Specify the path to the file")
            Else
                fileName = fileName.Substring(1, fileName.Length - 2)
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOUT = Converter.ToStringStandard(args(2))
            rangeOUT = rangeOUT.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            pathOUT = Converter.ToStringStandard(args(3))
            ' The output path must also be a quoted string. Its quotes are stripped the same way
            ' as the file name's.
            If Not pathOUT.StartsWith("""") Or Not pathOUT.EndsWith("""") Then
                Throw New Exception("Specify the path to the file")
            Else
                pathOUT = pathOUT.Substring(1, pathOUT.Length - 2)
            End If

            ' The worker's "1" or "0" is returned as a single operand.
            result = New Term() {New Term(excel_img(connect, save, quit, fileName, sheetName, rangeOUT, pathOUT), TermType.Operand, 0)}
            Return True
        End If

        ' A known name with the wrong argument count ends here, as does any function term this
        ' plugin does not handle.
        Return False
    End Function
#End Region
End Class
