Imports VATGenerator

''' <summary>Head office: needs the HQ stand-in (stubs/HQ/start.sh) on the port of NetTrade's ftp_settings.</summary>
Public Class HqTests
    Inherits MainWindowTests

    ''' <summary>Starts at head office as a new process would: the login fills the global area table once per process.</summary>
    Private Function OpenHq() As frmMain
        StartAs("RPOS6", "rpos6db", "1", "HQ")
        dtvatarea = New DataTable
        Return OpenMain()
    End Function

    ''' <summary>Types the user name and password and presses Login.</summary>
    Private Function Login(ByVal f As frmMain, ByVal user As String, ByVal password As String) As List(Of String)
        f.txthqusername.Text = user
        f.txthqpassword.Text = password
        Return Answer(Sub() f.cmdhqlogin.PerformClick())
    End Function

    ''' <summary>Starts at head office, logs in as hquser, picks Custom Date April 2024 and presses Proceed, answering with result.</summary>
    Private Function ProceedApril(ByVal result As DialogResult, ByRef f As frmMain) As List(Of String)
        f = OpenHq()
        Assert.Empty(Login(f, "hquser", "hq123"))
        ' Mono's ComboBox takes the program's SelectedItem = 0 for no group, so the user picks it.
        f.cmbgroup.SelectedIndex = 0
        f.cmbhqmonth.SelectedIndex = 0
        f.dtphqfrom.Value = New Date(2024, 4, 1)
        f.dtphqto.Value = New Date(2024, 4, 30)
        Dim main = f
        Dim texts = Answer(Sub() main.cmdproceed.PerformClick(), result)
        Dim until = Now.AddSeconds(30)
        Do Until f.PANEL.Visible Or Now > until
            Application.DoEvents()
        Loop
        Assert.True(f.PANEL.Visible)
        Return texts
    End Function

    <Fact>
    Public Sub LoginChecksTheFieldsThenTheService()
        Dim f = OpenHq()
        Assert.Equal("vatreportdb", dbname)
        Assert.Equal("TAMILNADU|INDIA", String.Join("|", Sql("select VF_FORM_NAME, VF_COUNTRY from vat_forms").Rows(0).ItemArray))
        Assert.True(f.pnlhqlogin.Visible And Not f.PANEL.Visible)

        Assert.Equal({"Please enter the Username & Password"}, Login(f, "", ""))
        Assert.Equal({"Please enter the Password"}, Login(f, "hquser", ""))
        Assert.Equal({"Invalid username or password"}, Login(f, "hquser", "hq124"))
        Assert.Equal("", f.txthqusername.Text & f.txthqpassword.Text)
        Assert.False(f.pnldownload.Visible)

        Assert.Empty(Login(f, "hquser", "hq123"))
        Assert.True(f.pnldownload.Visible And Not f.pnlhqlogin.Visible)
        Assert.Equal("TAMILNADU", f.cmbvatarea.Text)
        Assert.Equal({"CHENNAI OUTLETS", "MADURAI OUTLETS"}, f.cmbgroup.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("groupname"))))

        ' A proceed that fails (here its table is missing) says so and leaves the choices open.
        f.cmbgroup.SelectedIndex = 0
        Sql("alter table HQ_VAT_Download_Dtl rename to hq_vat_download_off")
        Dim texts As List(Of String)
        Try
            texts = Answer(Sub() f.cmdproceed.PerformClick())
        Finally
            Sql("alter table hq_vat_download_off rename to HQ_VAT_Download_Dtl")
        End Try
        Assert.Contains("hq_vat_download_dtl", Assert.Single(texts).ToLower)
        Assert.True(f.cmdproceed.Enabled And f.cmbvatarea.Enabled And f.cmbgroup.Enabled And f.cmbhqmonth.Enabled)
    End Sub

    <Fact>
    Public Sub ProceedImportsThePeriodGenerateFillsTheFormAndNoKeepsIt()
        Dim f As frmMain = Nothing
        OpenHq()
        Sql("delete from HQ_VAT_Download_Dtl")
        DisposeMain()
        Dim folder = Path.Combine(apppath, "Monthly_vat", "HQ", "01Apr2024_30Apr2024")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Assert.Empty(ProceedApril(DialogResult.Yes, f))
        Assert.Equal({"IN PROGRESS", "Centralized Vat Reporter", "TAMILNADU", "CHENNAI OUTLETS"}, {f.lblprogress.Text, f.Label19.Text, f.lblcountry.Text, f.Lblstate.Text})
        ' Group 1's April rows: six sales (one cancelled), three sales returns, six purchases, three purchase returns.
        Assert.Equal("6|8110|3|3|6|3|1|SUCCESS", String.Join("|", Sql("select (select count(*) from QryVATSalesDtl), (select sum(SlsAmount) from QryVATSalesDtl), " &
            "(select count(*) from QryVATSalesRetDtl), (select count(*) from QryTaxRates), (select count(*) from qryVATPurchaseDtl), " &
            "(select count(*) from qryVATPurchaseRetDtl), count(*), max(HVDD_DOWNLOAD_STATUS) from HQ_VAT_Download_Dtl").Rows(0).ItemArray))

        ' Generate fills the TAMILNADU form and its annexure (the five April sales not cancelled) under Monthly_vat\HQ.
        Tick(f, "FORM_I.xls")
        Dim texts = Answer(Sub() f.cmdExport.PerformClick())
        Assert.StartsWith("Successfully Exported!", texts.Last)
        Dim book = Path.Combine(folder, "FORM_I.xls")
        Assert.Equal("33123456789|HQ TEST OUTLET|2000|100|3000|150|1500|217.5|3000|435|800|1000|300|267.5",
                     String.Join("|", FormI(folder)))
        Assert.Equal("1|S001|1000|0|5|S005|2290|290|", String.Join("|", Cells(book, "ANNEX", "A5", "B5", "D5", "E5", "A9", "B9", "D9", "E9", "B10")))

        ' A second start for the same period asks; No keeps the imported rows (one taken away here stays away).
        Sql("delete from QryVATSalesDtl where BillNo = 'S006'")
        DisposeMain()
        texts = ProceedApril(DialogResult.No, f)
        Assert.Contains("already available", Assert.Single(texts))
        Assert.Equal({"TAMILNADU", "CHENNAI OUTLETS"}, {f.lblcountry.Text, f.Lblstate.Text})
        Assert.Equal(5, Sql("select count(*) from QryVATSalesDtl").Rows(0)(0))
    End Sub
End Class
