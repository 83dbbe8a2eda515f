Imports System.Reflection
Imports VATGenerator

''' <summary>
''' Checks how the command line fills the globals, how the month combo sets the period, and how a
''' first start opens Setup and then lists the state's forms. It also checks that a header
''' double-click ticks or clears every form, and that Setup shows the saved country and state.
''' </summary>
Public Class StartupTests
    Inherits MainWindowTests

    <Fact>
    Public Sub CommandLineSetsGlobalsAndHqForcesCode7()
        Assert.False(Global.VATGenerator.My.MyApplication.ReadCommandLine({"RPOS6", Server, "rpos6db", "secret"}))
        StartAs("RPOS6", "rpos6db", "2")
        ' The company argument "2" becomes the integer 2, and RPOS6 gives product code "3".
        Assert.Equal({"RPOS6", "rpos6db", "rpos6db", "secret", 2, "3", False, False},
                     New Object() {PRODUCT_NAME, dbname, basedbname, Pwd, iglbCompCode, PRODUCTCODE, is_hq, is_consolidated})
        ' A lower-case "hq" still sets is_hq, and CONSOLIDATED sets is_consolidated.
        StartAs("RPOS7", "rpos6db", "1", "hq", "CONSOLIDATED")
        Assert.Equal({"7", True, True}, New Object() {PRODUCTCODE, is_hq, is_consolidated})
        Assert.Equal("VATGen", objAP.pAPP_CompanyName)
    End Sub

    <Fact>
    Public Sub MonthComboSetsThePeriod()
        Dim f As New frmMain
        f.LoadMonthCombo()
        For Each m In {4, 1}
            f.cmbMonth.SelectedIndex = m
            ' Months after March fall in the previous year while today is in January to March;
            ' e.g. in February 2025, index 4 gives 1 to 30 April 2024 and index 1 gives January
            ' 2025.
            Dim y = If(m > 3 And Now.Month <= 3, Now.Year - 1, Now.Year)
            Assert.Equal(New Date(y, m, 1), f.dtpFrom.Value.Date)
            Assert.Equal(New Date(y, m, Date.DaysInMonth(y, m)), f.dtpTo.Value.Date)
            Assert.False(f.dtpFrom.Enabled)
        Next
        ' Index 0 is the custom choice: the dates become editable and To is set to today.
        f.cmbMonth.SelectedIndex = 0
        Assert.True(f.dtpFrom.Enabled)
        Assert.Equal(Now.Date, f.dtpTo.Value.Date)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub FirstStartOpensSetupThenListsTheStateForms()
        StartAs("RPOS6", "rpos6db", "1")
        ' With vat_forms and vat_register emptied the load acts as a first start and opens Setup,
        ' which the callback answers.
        Sql("delete from vat_forms")
        Sql("delete from vat_register")
        Dim f = OpenMain(Sub(d)
                             Dim s = DirectCast(d, VatSettings)
                             s.cmbcountry.SelectedItem = "INDIA"
                             s.Cmbstate.SelectedItem = "TAMILNADU"
                             s.cmdset.PerformClick()
                         End Sub)
        Assert.Equal("TAMILNADU|INDIA", String.Join("|", Sql("select VF_FORM_NAME, VF_COUNTRY from vat_forms").Rows(0).ItemArray))
        Assert.Equal(" TAMILNADU ", f.Lblstate.Text)
        Assert.True(f.Enabled)
        Dim names = f.DtGrid.Rows.Select(Function(r) CStr(r.Cells("FormName").Value)).ToList
        ' The grid lists every .xls in Forms\TAMILNADU, in any order.
        Assert.Equal(Directory.GetFiles(Path.Combine(apppath, "Forms", "TAMILNADU"), "*.xls").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n), names.OrderBy(Function(n) n))
        Assert.Empty(Sql("select * from VAT_VALUES").Rows)
        Assert.Equal({0.0, 5.0, 14.5}, Sql("select TAXPERC from vat_register order by 1").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))))

        ' A header double-click ticks every form, a second one clears them.
        Dim view = f.DtGrid.Controls(0)
        ' The double-click is raised on the grid's first child control through reflection, with a
        ' click count of 2 at point (10, 5).
        Dim doubleClick = view.GetType.GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each expected In {True, False}
            doubleClick.Invoke(view, {New MouseEventArgs(MouseButtons.Left, 2, 10, 5, 0)})
            Assert.All(f.DtGrid.Rows, Sub(r) Assert.Equal(expected, CBool(r.Cells("Select").Value)))
        Next

        ' Setup shows the saved pair, also for a later country whose first state is another one.
        Dim config = Path.Combine(apppath, "VAT_Config.XML"), original = File.ReadAllText(config)
        ' Adds VICTORIA ahead of the first AUSTRALIA state, so the saved NEW SOUTH WALES is not
        ' the country's first entry; Finally restores the file.
        File.WriteAllText(config, original.Replace("<STATE><COUNTRY>AUSTRALIA", "<STATE><COUNTRY>AUSTRALIA</COUNTRY><NAME>VICTORIA</NAME></STATE><STATE><COUNTRY>AUSTRALIA"))
        Sql("update vat_forms set VF_FORM_NAME = 'NEW SOUTH WALES', VF_COUNTRY = 'AUSTRALIA'")
        Dim shown As String = Nothing
        Try
            Answer(Sub() f.cmdVatSettings.PerformClick(),
                   onDialog:=Sub(d)
                                 Dim s = DirectCast(d, VatSettings)
                                 shown = s.cmbcountry.Text & "|" & s.Cmbstate.Text
                                 s.Close()
                             End Sub)
        Finally
            File.WriteAllText(config, original)
        End Try
        Assert.Equal("AUSTRALIA|NEW SOUTH WALES", shown)
    End Sub
End Class
