' Stand-in for the Infragistics grid-to-Excel exporter, writing .xls through NPOI: written for VATGenerator's calls only.
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports Infragistics.Win.UltraWinGrid
Imports NPOI.HSSF.UserModel

Namespace Infragistics.Excel

    Public Class Workbook
        Public ReadOnly Property Worksheets As New List(Of Worksheet)
    End Class

    Public Class Worksheet
        Public Property Name As String
        Public ReadOnly Property Workbook As Workbook

        Friend Sub New(workbook As Workbook, name As String)
            Me.Workbook = workbook
            Me.Name = name
            workbook.Worksheets.Add(Me)
        End Sub
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinGrid.ExcelExport

    Public Class BeginExportEventArgs
        Inherits EventArgs

        Public ReadOnly Property CurrentWorksheet As Infragistics.Excel.Worksheet

        Friend Sub New(sheet As Infragistics.Excel.Worksheet)
            CurrentWorksheet = sheet
        End Sub
    End Class

    Public Class UltraGridExcelExporter
        Inherits Component

        Public Event BeginExport As EventHandler(Of BeginExportEventArgs)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ' One sheet: a header row of the grid's column keys, then its rows; numbers stay numbers.
        Public Sub Export(grid As UltraGrid, fileName As String)
            Dim sheet As New Infragistics.Excel.Worksheet(New Infragistics.Excel.Workbook, "Sheet1")
            ' Only the worksheet's Name, read after this event, reaches the file; anything else a
            ' handler changes is lost, unlike Infragistics.
            RaiseEvent BeginExport(Me, New BeginExportEventArgs(sheet))

            Dim book As New HSSFWorkbook
            Dim target = book.CreateSheet(sheet.Name)
            ' Only a DataTable source is written, by its column names and default view, while
            ' Infragistics exports the grid's own rows and layout.
            Dim table = TryCast(grid.DataSource, DataTable)
            If table IsNot Nothing Then
                Dim header = target.CreateRow(0)
                For c = 0 To table.Columns.Count - 1
                    header.CreateCell(c).SetCellValue(table.Columns(c).ColumnName)
                Next
                Dim r = 1
                For Each source As DataRowView In table.DefaultView
                    Dim row = target.CreateRow(r)
                    For c = 0 To table.Columns.Count - 1
                        Dim value = source(c)
                        If IsDBNull(value) Then Continue For
                        If Type.GetTypeCode(value.GetType()) >= TypeCode.SByte And Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal Then
                            row.CreateCell(c).SetCellValue(CDbl(value))
                        Else
                            row.CreateCell(c).SetCellValue(value.ToString())
                        End If
                    Next
                    r += 1
                Next
            End If
            Using stream As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                book.Write(stream)
            End Using
        End Sub
    End Class

End Namespace
