Imports VATGenerator

Public Class ConsolidatedTests
    Inherits MainWindowTests

    ''' <summary>Starts the program for the company (TAMILNADU forms) with the month from and FORM_I ticked.</summary>
    Private Function Open(ByVal company As String, ByVal from As Date, ParamArray flags() As String) As frmMain
        StartAs("RPOS6", "rpos6db", company, flags)
        UseState("TAMILNADU")
        Dim f = OpenMain()
        SetPeriod(f, from, from.AddMonths(1).AddDays(-1))
        Tick(f, "FORM_I.xls")
        Return f
    End Function

    <Fact>
    Public Sub ConsolidatesTwoCompaniesWorkbooks()
        File.WriteAllText(Path.Combine(apppath, "AP_Pur_imp.ini"), "Server=" & Server & vbLf & "Password=secret" & vbLf)
        Dim cvf = Path.Combine(apppath, "C_VAT_FORM")
        If Directory.Exists(cvf) Then Directory.Delete(cvf, True)
        Directory.CreateDirectory(Path.Combine(cvf, "FORM_I"))
        Directory.CreateDirectory(Path.Combine(cvf, "TNSALES"))
        ' April of companies 1 and 2; company 2's March has no sales, so its e-filing file holds headers only.
        For Each run In {("1", #4/1/2024#), ("2", #4/1/2024#), ("2", #3/1/2024#)}
            Dim g = Open(run.Item1, run.Item2)
            Assert.False(g.CmdConsolidate.Visible)
            Answer(Sub() g.cmdExport.PerformClick())
            Dim made = Path.Combine(sDefPath, Format(run.Item2, "ddMMMyyyy_") & Format(run.Item2.AddMonths(1).AddDays(-1), "ddMMMyyyy") & "_Compid_" & run.Item1)
            Dim name = run.Item1 & Format(run.Item2, "MMM") & ".xls"
            File.Copy(Path.Combine(made, "FORM_I.xls"), Path.Combine(cvf, "FORM_I", "FORM_I_" & name))
            File.Copy(Path.Combine(made, "TNSALES.xls"), Path.Combine(cvf, "TNSALES", "TNSALES_" & name))
            DisposeMain()
        Next
        Dim log = Environment.GetEnvironmentVariable("PATH").Split(":"c).Select(Function(d) Path.Combine(d, "explorer.log")).
                      First(Function(l) File.Exists(Path.ChangeExtension(l, "exe")))
        Dim logged = If(File.Exists(log), File.ReadAllText(log).Length, 0)

        Dim f = Open("1", #4/1/2024#, "CONSOLIDATED")
        Assert.True(f.CmdConsolidate.Visible)
        Dim texts = Answer(Sub() f.CmdConsolidate.PerformClick())
        Assert.Equal({"Successfully Exported to Excel! Please find the Excel from Application Path"}, texts)
        Dim outDir = Path.Combine(sDefPath, "01Apr2024_30Apr2024").Replace("\", "/")
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).Substring(logged).Contains("explorer.exe " & outDir & " ("), 5000))

        Dim x = CreateObject("Excel.Application")
        x.Workbooks.Open(Path.Combine(outDir, "FORM_I.xls"))
        ' The program reads the workbooks in the folder's listing order (not sorted under Mono).
        Dim names = New DirectoryInfo(Path.Combine(cvf, "FORM_I")).GetFiles().Select(Function(i) i.Name).ToList
        Dim firstIs1 = names.IndexOf("FORM_I_1Apr.xls") < names.IndexOf("FORM_I_2Apr.xls")
        ' Return: VC cells summed over company 1 (x1) and company 2 (x3, and its empty March), the TIN from the first workbook.
        x.Sheets("RETURN").Activate()
        Assert.Equal(If(names(0) = "FORM_I_1Apr.xls", "29123456789", "29987654321"), CStr(x.Range("C3").Value))
        Assert.Equal({17200.0, 860, 9600, 480, 24000, 3480, 12000, 1740, 2400, 2000, 1200, -2120},
                     {"B9", "C9", "D9", "E9", "B10", "C10", "D10", "E10", "B11", "D11", "C13", "E14"}.Select(Function(c) CDbl(x.Range(c).Value)))
        ' Annexure: each company's seven April sales (company 2's amounts x3), numbered on; the empty March adds no row.
        x.Sheets("ANNEX").Activate()
        Dim c1 = {"S10401 1050", "S10408 1145"}, c2 = {"S20401 3150", "S20408 3435"}
        Assert.Equal({"1 ", "7 ", "8 ", "14 "}.Zip(If(firstIs1, c1.Concat(c2), c2.Concat(c1)), Function(n, r) n & r),
                     {5, 11, 12, 18}.Select(Function(r) CStr(x.Range("A" & r).Value & " " & x.Range("B" & r).Value & " " & x.Range("D" & r).Value)))
        Assert.Null(x.Range("A19").Value)
        Assert.Null(x.Range("B19").Value)
        x.Quit()

        ' E-filing: the rows of all three files (the empty one adds none), serial_no renumbered 1..14.
        x = CreateObject("Excel.Application")
        x.Workbooks.Open(Path.Combine(outDir, "TNSALES.xls"))
        x.Sheets("Sales").Activate()
        Assert.Equal({"serial_no", "BillNo"}, {CStr(x.Range("A1").Value), CStr(x.Range("B1").Value)})
        Assert.Equal(Enumerable.Range(1, 14).Select(Function(i) CDbl(i)), Enumerable.Range(2, 14).Select(Function(r) CDbl(x.Range("A" & r).Value)))
        Assert.Equal(7, Enumerable.Range(2, 14).Count(Function(r) CStr(x.Range("B" & r).Value).StartsWith("S2")))
        Assert.Null(x.Range("A16").Value)
        x.Quit()
    End Sub
End Class
