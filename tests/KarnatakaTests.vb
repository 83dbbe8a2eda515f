Imports VATGenerator

''' <summary>
''' Runs the main window's Generate for Karnataka and Meghalaya periods and checks the XML files it
''' writes against the seeded bills. Generate starts a session, sets the state, and clears old XML
''' from the period folder so that a file from an earlier run cannot pass. It then sets the period,
''' ticks the forms and hands back the messages through its ByRef argument. Entries flattens each
''' entry element into its child values joined with "|", so a whole bill compares as one string. The
''' negative-tax test swaps PATH for the run and restores it in Finally.
''' </summary>
Public Class KarnatakaTests
    Inherits MainWindowTests

    ''' <summary>Sets the state as the Setup dialog does, ticks the forms and presses Generate; returns the folder and the messages.</summary>
    Private Function Generate(ByVal state As String, ByVal from As Date, ByVal [to] As Date, ByRef texts As List(Of String), ParamArray forms() As String) As String
        StartAs("RPOS6", "rpos6db", "1")
        UseState(state)
        ' The folder name comes from the period and the company passed to StartAs, e.g. 1 to 30
        ' April 2024 gives "01Apr2024_30Apr2024_Compid_1".
        Dim dir = Path.Combine(apppath, "Monthly_vat", Format(from, "ddMMMyyyy") & "_" & Format([to], "ddMMMyyyy") & "_Compid_1")
        ' Only the XML files are removed and the folder itself stays, so each assertion on a
        ' file's presence or absence reflects this run.
        If Directory.Exists(dir) Then Array.ForEach(Directory.GetFiles(dir, "*.xml"), AddressOf File.Delete)
        Dim f = OpenMain()
        SetPeriod(f, from, [to])
        Tick(f, forms)
        ' The messages go back through the ByRef argument, so the caller can check them alongside
        ' the returned folder.
        texts = Answer(Sub() f.cmdExport.PerformClick())
        Return dir
    End Function

    ''' <summary>
    ''' Elements keep document order, and empty children still add a field, so "LUMPSUM " keeps its
    ''' trailing space and "|0|" columns stay in place.
    ''' </summary>
    Private Shared Function Entries(ByVal file As String, ByVal entry As String) As String()
        Return XDocument.Load(file).Root.Elements(entry).Select(Function(e) String.Join("|", e.Elements.Select(Function(x) x.Value))).ToArray
    End Function

    <Fact>
    Public Sub KarnatakaXmlFormsCarryTheSeedBills()
        Dim texts As List(Of String) = Nothing
        Dim dir = Generate("KARNATAKA", #4/1/2024#, #4/30/2024#, texts, "SALES_XML.xls", "PURCHASE_XML.xls", "SALES_RETURN_XML.xls", "PURCHASE_RETURN_XML.xls", "CST_PURCHASE_XML.xls", "CST_SALES_XML.xls")
        Assert.StartsWith("Successfully Exported!", texts.Last)
        ' Local bills only (no CST sale S10406, no cancelled S10407); the validation procedure has stripped "&" and "/".
        Assert.Equal({"29000000000|Ravi Kumar|S10401|2024-04-05|1000|50|0|1050",
                      "29100000002|Sharma Medicals|S10402|2024-04-10|2010|290|0|2300",
                      "29100000003|Meena Traders|S10403|2024-04-12|400|20|0|420",
                      "29000000000|Ravi Kumar|S10404|2024-04-15|300|0|0|300",
                      "29000000000|LUMPSUM |S10405|2024-04-18|200|0|0|200",
                      "29100000008|AB Stores|S10408|2024-04-28|1000|145|0|1145"}, Entries(Path.Combine(dir, "VAT_SAL.xml"), "SaleInvoiceDetails"))
        ' The header: the shop's TIN and the month, two digits.
        Assert.Equal({"29123456789", "04"}, {"TinNo", "Period"}.Select(Function(n) XDocument.Load(Path.Combine(dir, "VAT_SAL.xml")).Root.Element(n).Value))
        ' Local purchases by receipt date; the URD and CST bills are not in it.
        Assert.Equal({"29200000001|Karnataka Pharma Distributors|KPD10401|2024-04-01|2000|100|0|2100",
                      "29200000002|Bangalore Drug House|BDH10402|2024-04-04|4020|580|0|4600",
                      "29200000001|Karnataka Pharma Distributors|KPD10406|2024-04-12|600|0|0|600",
                      "29200000002|Bangalore Drug House|BDH10407|2024-04-15|800|40|0|840"}, Entries(Path.Combine(dir, "VAT_PUR.xml"), "PurchaseInvoiceDetails"))
        ' Sorted before comparing, so only the set of credit notes is checked, not the order they
        ' are written in.
        Assert.Equal({"SR10401|2024-04-22|29000000000|Ravi Kumar|200.00|10.00|0.00|210.00|S10401|2024-04-05",
                      "SR10402|2024-04-26|29100000002|Sharma Medicals|400.00|58.00|0.00|458.00|S10402|2024-04-10",
                      "SR10403|2024-04-27|29000000000|Ravi Kumar|100.00|0.00|0.00|100.00|S10404|2024-04-15"},
                     Entries(Path.Combine(dir, "VAT_SR.xml"), "CreditInvoiceDetails").OrderBy(Function(s) s))
        Assert.Equal({"PR10401|2024-04-20|29200000001|Karnataka Pharma Distributors|300.00|15.00|0.00|315.00|KPD10401|2024-04-01",
                      "PR10403|2024-04-23|29200000001|Karnataka Pharma Distributors|50.00|0.00|0.00|50.00|KPD10406|2024-04-12"}, Entries(Path.Combine(dir, "VAT_PR.xml"), "DebitInvoiceDetails"))
        Assert.Equal({"32300000004|Kerala Health Supplies|MG Road, Kochi|KHS10404|2024-04-06|2290.00|0|0|2290.00|C|1|1|200|1",
                      "33300000003|Chennai Medical Agencies|T Nagar, Chennai|CMA10403|2024-04-05|1050.00|0|0|1050.00|C|1|1|100|1"}, Entries(Path.Combine(dir, "CST_PUR.xml"), "ISPurInv"))
        Assert.Equal({"33200000006|Deccan Agencies|Anna Salai, Chennai|S10406|2024-04-20|1050.00|0|0|1050.00|E1|1|1|20"}, Entries(Path.Combine(dir, "CST_SAL.xml"), "ISSalesInv"))
    End Sub

    <Fact>
    Public Sub NegativeTaxBillIsLoggedAndBlocksTheSalesFile()
        ' The routine opens the log with notepad and then Ends the program; without a notepad on PATH that
        ' Shell throws into the routine's own Catch, so the runner survives what comes before End.
        Dim log = Path.Combine(apppath, "Karnataka_Negative_tax.log")
        ' File.Delete does nothing when the file is missing; clearing the log first makes its last
        ' line come from this run.
        File.Delete(log)
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        ' With PATH pointing nowhere, the routine's Shell to notepad cannot find the program and
        ' throws.
        Environment.SetEnvironmentVariable("PATH", "/nonexistent")
        Dim texts As List(Of String) = Nothing
        Try
            Dim dir = Generate("KARNATAKA", #6/1/2024#, #6/30/2024#, texts, "SALES_XML.xls")
            Assert.False(File.Exists(Path.Combine(dir, "VAT_SAL.xml")))
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        ' The first message names the log file under apppath.
        Assert.Contains(apppath & "\Karnataka_Negative_tax.log", texts(0))
        ' Columns are bill number, date as dd-MM-yy, amount and tax; the tax of -5 is the negative
        ' entry.
        Assert.Equal("S10601         10-06-24         100         -5", File.ReadAllLines(log).Last)
    End Sub

    <Fact>
    Public Sub MeghalayaWritesOneFilePerCstSupplier()
        Dim texts As List(Of String) = Nothing
        ' An address with "&" stays well-formed XML.
        StartAs("RPOS6", "rpos6db", "1")
        ' The address change is made before Generate and stays in the database, because Generate
        ' only starts the session again.
        Sql("update qryvatpurtna1 set dist_address = 'T Nagar & Co, Chennai' where inv_no = 'CMA10403'")
        Dim dir = Generate("MEGHALAYA", #4/1/2024#, #4/30/2024#, texts, "CST_PURCHASE_XML.xls")
        ' One file is written per interstate supplier, named as supplier name and TIN with an
        ' upper-case .XML extension.
        Assert.Equal({"Chennai Medical Agencies_33300000003.XML", "Kerala Health Supplies_32300000004.XML"}, Directory.GetFiles(dir, "*.XML").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        Assert.Equal({"C|33300000003|Chennai Medical Agencies|T Nagar & Co, Chennai|.|CMA10403|05-Apr-2024|1050|3004|PO10403|02/04/2024|R"},
                     Entries(Path.Combine(dir, "Chennai Medical Agencies_33300000003.XML"), "invoice"))
        Assert.Equal({"C|32300000004|Kerala Health Supplies|MG Road, Kochi|.|KHS10404|06-Apr-2024|2290|3004|PO10404|03/04/2024|R"},
                     Entries(Path.Combine(dir, "Kerala Health Supplies_32300000004.XML"), "invoice"))
    End Sub
End Class
