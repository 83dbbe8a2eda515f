' Stand-in for Excel automation (Microsoft.Office.Interop.Excel, ProgId Excel.Application) over NPOI, written for VATGenerator's calls only.
' The workbook code here (open, cell read/write, row insert, save) is also used by the OpenOffice stand-in and AP_Pur_imp.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>One Excel instance: the workbooks it opened, the last one being the active workbook.</summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Private _workbooks As Workbooks

        Public Property Visible As Boolean
        Public Property ActiveWorkbook As Workbook

        Public ReadOnly Property Workbooks As Workbooks
            Get
                If _workbooks Is Nothing Then _workbooks = New Workbooks(Me)
                Return _workbooks
            End Get
        End Property

        Public Function Sheets(ByVal name As Object) As Worksheet
            Return ActiveWorkbook.Sheet(CStr(name))
        End Function

        Public Function Range(ByVal address As Object) As Range
            Return ActiveWorkbook.ActiveSheet.Range(CStr(address))
        End Function

        Public Function Cells(ByVal row As Object, ByVal column As Object) As Range
            Return ActiveWorkbook.ActiveSheet.Cells(CInt(row), CInt(column))
        End Function

        ''' <summary>Rows.Count: 65536 for .xls, 1048576 for .xlsx.</summary>
        Public ReadOnly Property Rows As Extent
            Get
                Return New Extent(ActiveWorkbook.Book.SpreadsheetVersion.MaxRows)
            End Get
        End Property

        ''' <summary>Columns.Count: 256 for .xls, 16384 for .xlsx.</summary>
        Public ReadOnly Property Columns As Extent
            Get
                Return New Extent(ActiveWorkbook.Book.SpreadsheetVersion.MaxColumns)
            End Get
        End Property

        ''' <summary>Closes every workbook of this instance; what was not saved is lost.</summary>
        Public Sub Quit()
            If _workbooks IsNot Nothing Then _workbooks.CloseAll()
            ActiveWorkbook = Nothing
        End Sub
    End Class

    Public Class Extent
        Public ReadOnly Property Count As Integer

        Public Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly _app As Application
        Private ReadOnly _open As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            _app = app
        End Sub

        Public Function Open(ByVal Filename As Object) As Workbook
            Dim book = Workbook.Load(CStr(Filename))
            _open.Add(book)
            _app.ActiveWorkbook = book
            Return book
        End Function

        Friend Sub CloseAll()
            For Each book In _open
                book.Close()
            Next
            _open.Clear()
        End Sub
    End Class

    ''' <summary>A workbook file held in memory: .xls through HSSF, .xlsx/.xlsm through XSSF.</summary>
    Public Class Workbook
        Private _path As String
        Private _dateStyle As ICellStyle
        Friend Book As IWorkbook
        Friend ActiveSheet As Worksheet

        Public Shared Function Load(ByVal path As String) As Workbook
            Dim wb As New Workbook
            wb._path = path
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                If System.IO.Path.GetExtension(path).ToLowerInvariant() = ".xls" Then
                    wb.Book = New HSSFWorkbook(fs)
                Else
                    wb.Book = New XSSFWorkbook(fs)
                End If
            End Using
            wb.ActiveSheet = New Worksheet(wb, wb.Book.GetSheetAt(wb.Book.ActiveSheetIndex))
            Return wb
        End Function

        ''' <summary>The sheet of that name (any case); an unknown name throws, as Excel does.</summary>
        Public Function Sheet(ByVal name As String) As Worksheet
            Dim s = Book.GetSheet(name)
            If s Is Nothing Then Throw New COMException("Subscript out of range: no sheet named '" & name & "'.")
            Return New Worksheet(Me, s)
        End Function

        ''' <summary>Recomputes the formulas that NPOI can evaluate, then writes the workbook back to its file.</summary>
        Public Sub Save()
            Dim evaluator = Book.GetCreationHelper().CreateFormulaEvaluator()
            For i = 0 To Book.NumberOfSheets - 1
                Dim s = Book.GetSheetAt(i)
                For Each r As IRow In s
                    For Each c In r.Cells
                        If c.CellType = CellType.Formula Then
                            Try
                                evaluator.EvaluateFormulaCell(c)
                            Catch ex As Exception
                                ' A function NPOI lacks keeps its old result; Excel recomputes on opening.
                            End Try
                        End If
                    Next
                Next
                s.ForceFormulaRecalculation = True
            Next
            Using ms As New MemoryStream
                Book.Write(ms)
                File.WriteAllBytes(_path, ms.ToArray())
            End Using
        End Sub

        Public Sub Close()
            Book = Nothing
            ActiveSheet = Nothing
        End Sub

        Friend Function DateStyle() As ICellStyle
            If _dateStyle Is Nothing Then
                _dateStyle = Book.CreateCellStyle()
                _dateStyle.DataFormat = Book.CreateDataFormat().GetFormat("dd-mm-yyyy")
            End If
            Return _dateStyle
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly _book As Workbook
        Public ReadOnly Property Sheet As ISheet

        ''' <summary>What `New Worksheet` makes before CreateObject: an empty placeholder.</summary>
        Public Sub New()
        End Sub

        Friend Sub New(ByVal book As Workbook, ByVal sheet As ISheet)
            _book = book
            Me.Sheet = sheet
        End Sub

        ''' <summary>Makes this the active and only selected sheet (two selected tabs would open grouped).</summary>
        Public Sub Activate()
            _book.ActiveSheet = Me
            Dim index = _book.Book.GetSheetIndex(Sheet)
            For i = 0 To _book.Book.NumberOfSheets - 1
                _book.Book.GetSheetAt(i).IsSelected = (i = index)
            Next
            _book.Book.SetActiveSheet(index)
        End Sub

        ''' <summary>A cell ("B5", "$B$5") or a block ("B5:B7").</summary>
        Public Function Range(ByVal address As String) As Range
            Dim a = CellRangeAddress.ValueOf(address.Replace("$", ""))
            Return New Range(Me, a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn)
        End Function

        ''' <summary>1-based row and column, as in Excel.</summary>
        Public Function Cells(ByVal row As Integer, ByVal column As Integer) As Range
            Return New Range(Me, row - 1, column - 1, row - 1, column - 1)
        End Function

        ''' <summary>Number (Double), text (String), Boolean, date (DateTime) or Nothing for an empty cell.</summary>
        Public Function GetValue(ByVal row As Integer, ByVal col As Integer) As Object
            Dim r = Sheet.GetRow(row)
            Dim c = If(r Is Nothing, Nothing, r.GetCell(col))
            If c Is Nothing Then Return Nothing
            Dim t = c.CellType
            If t = CellType.Formula Then t = c.CachedFormulaResultType
            Select Case t
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(c) Then Return c.DateCellValue
                    Return c.NumericCellValue
                Case CellType.String
                    Return c.StringCellValue
                Case CellType.Boolean
                    Return c.BooleanCellValue
            End Select
            Return Nothing
        End Function

        ''' <summary>Writes a value over whatever the cell held (formula included), keeping its format:
        ''' numbers as numbers, String as text, Nothing/DBNull/"" as an empty cell.</summary>
        Public Sub SetValue(ByVal row As Integer, ByVal col As Integer, ByVal value As Object)
            Dim r = If(Sheet.GetRow(row), Sheet.CreateRow(row))
            Dim c = r.GetCell(col)
            Dim style = If(c Is Nothing, Sheet.GetColumnStyle(col), c.CellStyle)
            If c IsNot Nothing Then r.RemoveCell(c)
            c = r.CreateCell(col)
            If style IsNot Nothing Then c.CellStyle = style
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                Return
            ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                c.SetCellValue(CStr(value))
            ElseIf TypeOf value Is Boolean Then
                c.SetCellValue(CBool(value))
            ElseIf TypeOf value Is DateTime Then
                c.SetCellValue(CDate(value))
                If Not DateUtil.IsCellDateFormatted(c) Then c.CellStyle = _book.DateStyle()
            Else
                c.SetCellValue(CDbl(value))
            End If
        End Sub

        ''' <summary>Inserts count empty rows at 0-based index row, moving the rows below down; the new
        ''' rows take the height and cell formats of the row above, as Excel gives them.</summary>
        Public Sub InsertRows(ByVal row As Integer, ByVal count As Integer)
            If row <= Sheet.LastRowNum Then Sheet.ShiftRows(row, Sheet.LastRowNum, count, True, False)
            Dim above = If(row > 0, Sheet.GetRow(row - 1), Nothing)
            If above Is Nothing Then Return
            For i = row To row + count - 1
                Dim nr = Sheet.CreateRow(i)
                nr.Height = above.Height
                If above.RowStyle IsNot Nothing Then nr.RowStyle = above.RowStyle
                For Each c In above.Cells
                    nr.CreateCell(c.ColumnIndex).CellStyle = c.CellStyle
                Next
            Next
        End Sub
    End Class

    ''' <summary>A block of cells of one sheet, 0-based inclusive bounds.</summary>
    Public Class Range
        Private ReadOnly _ws As Worksheet
        Private ReadOnly _r1, _c1, _r2, _c2 As Integer

        Friend Sub New(ByVal ws As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            _ws = ws
            _r1 = r1 : _c1 = c1 : _r2 = r2 : _c2 = c2
        End Sub

        ''' <summary>Get: the top-left cell. Set: a 2-D array fills the block from its first element
        ''' (what lies outside the array is left alone); any other value goes into every cell.</summary>
        Public Property Value As Object
            Get
                Return _ws.GetValue(_r1, _c1)
            End Get
            Set(ByVal v As Object)
                Dim arr = TryCast(v, Array)
                For r = _r1 To _r2
                    For c = _c1 To _c2
                        If arr Is Nothing Then
                            _ws.SetValue(r, c, Typed(v))
                        ElseIf arr.Rank = 2 Then
                            Dim i = arr.GetLowerBound(0) + r - _r1, j = arr.GetLowerBound(1) + c - _c1
                            If i <= arr.GetUpperBound(0) AndAlso j <= arr.GetUpperBound(1) Then _ws.SetValue(r, c, Typed(arr.GetValue(i, j)))
                        End If
                    Next
                Next
            End Set
        End Property

        ''' <summary>Text that reads as a number is stored as a number, as Excel does with a value it is given.</summary>
        Private Shared Function Typed(ByVal v As Object) As Object
            Dim d As Double
            If TypeOf v Is String AndAlso Double.TryParse(CStr(v), d) Then Return d
            Return v
        End Function

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(_ws, _r1, 0, _r2, _ws.Sheet.Workbook.SpreadsheetVersion.LastColumnIndex)
            End Get
        End Property

        ''' <summary>Inserts as many rows as the block has, at its first row (the EntireRow.Insert() case).</summary>
        Public Sub Insert()
            _ws.InsertRows(_r1, _r2 - _r1 + 1)
        End Sub
    End Class

End Namespace
