Imports Microsoft.Office.Interop.Excel
Imports VATGenerator

''' <summary>
''' Exports through the Calc stand-in: defExportType "O", as frmMain_Load leaves it where OpenOffice is
''' installed and Excel is not (the test script registers Excel, so frmMain_Load picks "E").
''' Company 1, May 2024: twice April's figures, and no special characters, so no question is asked.
''' </summary>
Public Class CalcTests
    Inherits MainWindowTests

    Public Overrides Sub Dispose()
        defExportType = "E"
        MyBase.Dispose()
    End Sub

    Private Shared Function OpenMay() As frmMain
        StartAs("RPOS6", "rpos6db", "1")
        UseState("TAMILNADU")
        Dim f = OpenMain()
        f.cmbMonth.SelectedIndex = 0
        f.dtpFrom.Value = #5/1/2024#
        f.dtpTo.Value = #5/31/2024#
        Return f
    End Function

    ''' <summary>Ticks one form, generates it with the given exporter and returns the messages shown.</summary>
    Private Shared Function Generate(ByVal f As frmMain, ByVal exporter As String, ByVal form As String) As List(Of String)
        Tick(f, form)
        defExportType = exporter
        Return Answer(Sub() f.cmdExport.PerformClick())
    End Function

    Private Shared Function Output(ByVal form As String) As String
        Return Path.Combine(apppath, "Monthly_vat", "01May2024_31May2024_Compid_1", form)
    End Function

    ''' <summary>The sheet's non-empty cells in A1:H20 as "A1=text"; text that reads as a number is shown as that number.</summary>
    Private Shared Function Dump(ByVal form As String, ByVal sheet As String) As List(Of String)
        Dim ws = Workbook.Load(Output(form)).Sheet(sheet)
        Dim cells As New List(Of String)
        For r = 1 To 20
            For c = 1 To 8
                Dim v = ws.Cells(r, c).Value, d As Double
                If TypeOf v Is String AndAlso Double.TryParse(v, d) Then v = d
                If v IsNot Nothing Then cells.Add(Chr(64 + c) & r & "=" & CStr(v))
            Next
        Next
        Return cells
    End Function

    <Fact>
    Public Sub GenerateThroughCalcFillsFormILikeExcel()
        ' A footer under the annexure's first row: both exporters push it down below the rows.
        Dim template = Path.Combine(apppath, "Forms", "TAMILNADU", "FORM_I.xls"), saved = File.ReadAllBytes(template)
        SetCell(template, "ANNEX", "A6", "Total")
        Try
            GenerateBoth()
        Finally
            File.WriteAllBytes(template, saved)
        End Try
    End Sub

    Private Sub GenerateBoth()
        Dim f = OpenMay()
        Generate(f, "E", "FORM_I.xls")
        Dim excelReturn = Dump("FORM_I.xls", "RETURN"), excelAnnex = Dump("FORM_I.xls", "ANNEX")
        File.Delete(Output("FORM_I.xls"))
        Assert.Equal({"Successfully Exported! Please find the Data from Application Path"}, Generate(f, "O", "FORM_I.xls"))
        Dim calcReturn = Dump("FORM_I.xls", "RETURN"), calcAnnex = Dump("FORM_I.xls", "ANNEX")
        Assert.Equal(excelReturn, calcReturn)
        ' Calc's setString keeps "8600.00" as text where Excel stores the number: this copy came through Calc.
        Assert.IsType(Of String)(Workbook.Load(Output("FORM_I.xls")).Sheet("RETURN").Range("B9").Value)
        Assert.Equal(excelAnnex, calcAnnex)
        Assert.Subset(calcReturn.ToHashSet, {"B9=8600", "C9=430", "D9=4800", "E9=240", "B10=12000", "C10=1740", "D10=6000", "E10=870",
                                             "B11=1200", "C11=0", "D11=1000", "E11=0", "C13=600", "E14=-1060"}.ToHashSet)
        ' Rows 5 to 11: serial, bill, amount, tax, rate of the seven bills (the cancelled one is not copied to May).
        Assert.Equal({"1 S10501 2100 100 5", "2 S10502 4600 580 14.5", "3 S10503 840 40 5", "4 S10504 600 0 0",
                      "5 S10505 400 0 0", "6 S10506 2100 100 5", "7 S10508 2290 290 14.5", ""},
                     Enumerable.Range(5, 8).Select(Function(r) String.Join(" ", calcAnnex.Where(Function(c) c.Substring(1).StartsWith(r & "=") AndAlso c(0) <> "C"c).Select(Function(c) c.Split("="c)(1)))))
        Assert.Contains("A13=Total", calcAnnex)
    End Sub

    <Fact>
    Public Sub SectionForTheOtherExporterIsRefusedAndItsCopyDeleted()
        Dim f = OpenMay()
        Assert.Equal("Access Denied!. This template contains Excel macros. It wont export on Open office. Please install Excel and try again.", Generate(f, "O", "FORM_EX.xls")(0))
        Assert.False(File.Exists(Output("FORM_EX.xls")))
        Assert.Contains("wont export on MS Excel", Generate(f, "E", "FORM_OO.xls")(0))
        Assert.False(File.Exists(Output("FORM_OO.xls")))
        Generate(f, "O", "FORM_OO.xls")
        Assert.Contains("C5=240", Dump("FORM_OO.xls", "OOFORM"))
    End Sub
End Class
