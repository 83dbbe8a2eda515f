Imports System.Xml
Imports VATGenerator

Public Class GenerateTests
    Inherits MainWindowTests

    Private ReadOnly Folder As String = Path.Combine(apppath, "Monthly_vat", "01Apr2024_30Apr2024_Compid_1")
    Private ReadOnly MayFolder As String = Path.Combine(apppath, "Monthly_vat", "01May2024_31May2024_Compid_1")

    ''' <summary>Starts as the seed's RPOS6 company 1 in TAMILNADU for the month, with only the given forms ticked.</summary>
    Private Function OpenMonth(ByVal month As Integer, ParamArray forms() As String) As frmMain
        StartAs("RPOS6", "rpos6db", "1")
        UseState("TAMILNADU")
        For Each d In {Folder, MayFolder}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        Dim f = OpenMain()
        SetPeriod(f, New Date(2024, month, 1), New Date(2024, month, Date.DaysInMonth(2024, month)))
        Tick(f, forms)
        Return f
    End Function

    ''' <summary>Waits for explorer.exe (stubs/bin, first on PATH) to log that it opened the folder.</summary>
    Private Sub AssertExplorerOpened(ByVal dir As String, ByVal since As Date)
        Dim log = Path.Combine(Environment.GetEnvironmentVariable("PATH").Split(":"c).First(Function(p) File.Exists(Path.Combine(p, "explorer.exe"))), "explorer.log")
        Dim opened = Function() File.Exists(log) AndAlso File.ReadAllLines(log).Any(Function(l) l.StartsWith("explorer.exe " & dir.Replace("\", "/") & " (") AndAlso Date.Parse(l.Substring(l.LastIndexOf("(") + 1).TrimEnd(")"c)) >= since.AddSeconds(-1))
        For i = 1 To 50
            If opened() Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.True(opened(), "explorer.exe not called on " & dir)
    End Sub

    ''' <summary>Cell values of one sheet of a workbook, read through the Excel stand-in.</summary>
    <Fact>
    Public Sub GenerateFillsTheMonthsFormsAnnexureAndEfiling()
        Dim f = OpenMonth(4, "FORM_I.xls")
        Sql("update qryvatsalutra2 set cust_name = 'A&B Stores' where bill_no = 'S10408'")
        Dim started = Now
        Dim texts = Answer(Sub() f.cmdExport.PerformClick())
        Assert.Equal(3, texts.Count)
        Assert.Contains("special characters", texts(0))
        Assert.StartsWith("Successfully Exported!", texts(2))
        Assert.Equal("AB Stores", Sql("select cust_name from qryvatsalutra2 where bill_no = 'S10408'").Rows(0)(0))
        Assert.True(f.cmdExport.Enabled And f.cmdClose.Enabled And f.cmdVatSettings.Enabled)

        Dim xml As New XmlDocument
        xml.Load(Path.Combine(apppath, "FormValues.xml"))
        Dim v = Function(n As String) xml.DocumentElement(n).InnerText
        Assert.Equal({"4300.00", "215.00", "2400.00", "120.00", "6000.00", "870.00", "3000.00", "435.00", "200.00", "29.00", "400.00", "58.00", "550.00", "44.00"},
                     {v("D5PURAMT"), v("D5PURTAX"), v("D5SLSAMT"), v("D5SLSTAX"), v("D14.5PURAMT"), v("D14.5PURTAX"), v("D14.5SLSAMT"), v("D14.5SLSTAX"),
                      v("D14.5PURRETAMT"), v("D14.5PURRETTAX"), v("D14.5SLSRETAMT"), v("D14.5SLSRETTAX"), v("TOTPURRETAMT"), v("TOTPURRETTAXAMT")})

        ' The filled form: the period's figures per rate, the purchase return and the computed formula.
        Assert.Equal({"29123456789", "Sri Lakshmi Medicals", "4300", "215", "2400", "120", "6000", "870", "3000", "435", "600", "500", "300", "-530"},
                     FormI(Folder))
        ' The annexure: the seven sales of April that are not cancelled, from row 5.
        Assert.Equal({"1", "S10401", "1050", "50", "7", "S10408", "1145", "145", ""},
                     Cells(Path.Combine(Folder, "FORM_I.xls"), "ANNEX", "A5", "B5", "D5", "E5", "A11", "B11", "D11", "E11", "B12"))
        ' The e-filing export: header row and the same seven sales.
        Assert.Equal({"serial_no", "BillNo", "1", "S10401", "7", "S10408", ""},
                     Cells(Path.Combine(Folder, "TNSALES.xls"), "Sales", "A1", "B1", "A2", "B2", "A8", "B8", "B9"))
        AssertExplorerOpened(Folder, started)
    End Sub

    <Fact>
    Public Sub NothingTickedFillsNothingAndAnOpenOfficeTemplateIsRefused()
        ' May 2024 has no special characters, so the validation asks nothing.
        Dim f = OpenMonth(5)
        Assert.Empty(Answer(Sub() f.cmdExport.PerformClick()))
        Assert.False(Directory.Exists(MayFolder))

        ' FORM_OO's section needs OpenOffice Calc (~~O) while Excel is installed: refused, and its copy deleted.
        Tick(f, "FORM_OO.xls")
        Dim texts = Answer(Sub() f.cmdExport.PerformClick())
        Assert.StartsWith("Access Denied!", texts(0))
        Assert.Contains("Open office", texts(0))
        Assert.False(File.Exists(Path.Combine(MayFolder, "FORM_OO.xls")))
    End Sub

    <Fact>
    Public Sub FailedExportsLeaveTheButtonsOnAndTheNextExportFillsTheForm()
        StartAs("RPOS6", "rpos6db", "1", "CONSOLIDATED")
        UseState("TAMILNADU")
        Dim f = OpenMain()
        Tick(f, "FORM_I.xls")
        ' Files where March's output folders belong: Generate and the consolidated report cannot make them.
        SetPeriod(f, #3/1/2024#, #3/31/2024#)
        Dim blocked = {"01Mar2024_31Mar2024_Compid_1", "01Mar2024_31Mar2024"}.Select(Function(n) Path.Combine(apppath, "Monthly_vat", n)).ToArray
        Array.ForEach(blocked, Sub(b) File.WriteAllText(b, ""))
        Try
            For Each button In {f.cmdExport, f.CmdConsolidate}
                Answer(Sub() button.PerformClick())
                Assert.True(f.cmdExport.Enabled And f.cmdClose.Enabled And f.cmdVatSettings.Enabled And f.CmdConsolidate.Enabled)
            Next
        Finally
            Array.ForEach(blocked, AddressOf File.Delete)
        End Try

        ' May's annexure query fails once (a column is missing); the next Generate fills the form.
        SetPeriod(f, #5/1/2024#, #5/31/2024#)
        Sql("alter table qryvatsalesdtl rename column slstaxamt to slstaxamt_off")
        Try
            Answer(Sub() f.cmdExport.PerformClick())
        Finally
            Sql("alter table qryvatsalesdtl rename column slstaxamt_off to slstaxamt")
        End Try
        Assert.StartsWith("Successfully Exported!", Answer(Sub() f.cmdExport.PerformClick()).Last)
        Assert.Equal({"1", "S10501", "2100", "100", "4800", "240"},
                     Cells(Path.Combine(MayFolder, "FORM_I.xls"), "ANNEX", "A5", "B5", "D5", "E5").Concat(Cells(Path.Combine(MayFolder, "FORM_I.xls"), "RETURN", "D9", "E9")))
    End Sub

    <Fact>
    Public Sub SalesPurchaseInvoiceRowsAreFilledInPlace()
        ' A sales/purchase invoice form made of FORM_I's annexure, with a line under its ruled rows that must stay put.
        Dim forms = Path.Combine(apppath, "Forms", "TAMILNADU"), template = Path.Combine(forms, "SALES_PURCHASE_INVOICE.xls")
        File.Copy(Path.Combine(forms, "FORM_I.xls"), template, True)
        File.WriteAllLines(Path.ChangeExtension(template, "INI"), File.ReadAllLines(Path.Combine(forms, "FORM_I.INI")).
            SkipWhile(Function(l) Not l.StartsWith("[[ANNEX")).TakeWhile(Function(l) Not l.StartsWith("[[\ANNEX")).Append("[[\ANNEX]]"))
        SetCell(template, "ANNEX", "A20", "Signature")
        Try
            Dim f = OpenMonth(5, "SALES_PURCHASE_INVOICE.xls")
            Answer(Sub() f.cmdExport.PerformClick())
            Assert.Equal({"1", "S10501", "7", "S10508", "Signature"}, Cells(Path.Combine(MayFolder, "SALES_PURCHASE_INVOICE.xls"), "ANNEX", "A5", "B5", "A11", "B11", "A20"))
        Finally
            File.Delete(template)
            File.Delete(Path.ChangeExtension(template, "INI"))
        End Try
    End Sub

    <Fact>
    Public Sub VatPictureOpensTheOutputFolder()
        Dim f = OpenMonth(4)
        Dim started = Now
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.picVat, {EventArgs.Empty})
        AssertExplorerOpened(sDefPath, started)
    End Sub
End Class
