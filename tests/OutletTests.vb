Imports System.Xml
Imports VATGenerator

Public Class OutletTests
    Inherits MainWindowTests

    Private ReadOnly Folder As String = Path.Combine(apppath, "Monthly_vat", "01Apr2024_30Apr2024_Compid_1")

    ''' <summary>Starts the outlet in TAMILNADU, runs Generate on FORM_I for April 2024 and answers Yes to what it asks.</summary>
    Private Function GenerateApril(ByVal product As String, ByVal database As String) As List(Of String)
        StartAs(product, database, "1")
        UseState("TAMILNADU")
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Dim f = OpenMain()
        SetPeriod(f, New Date(2024, 4, 1), New Date(2024, 4, 30))
        Tick(f, "FORM_I.xls")
        Return Answer(Sub() f.cmdExport.PerformClick())
    End Function

    ''' <summary>FORM_I's TIN, shop name and figures (seed.sql's company 1 April, times the outlet's factor).</summary>
    Private Sub AssertForm(ByVal tin As String, ByVal name As String, ByVal factor As Double)
        Dim figures = {4300.0, 215, 2400, 120, 6000, 870, 3000, 435, 600, 500, 300, -530}.Select(Function(x) CStr(x * factor))
        Assert.Equal({tin, name}.Concat(figures),
                     FormI(Folder))
    End Sub

    ''' <summary>
    ''' DE reads its header from COMPANYMAST 'C1', its rates from TAX and its interstate purchases from QryVatPurBase,
    ''' and runs the validation procedure; TRAC reads acccompanymaster (its company has no fax number) and QryTaxRates
    ''' and skips the procedure.
    ''' </summary>
    <Fact>
    Public Sub DeAndTracOutletsFillFormIFromTheirOwnDatabases()
        Dim texts = GenerateApril("DE", "dedbase1")
        Assert.Equal(3, texts.Count)
        Assert.Contains("special characters", texts(0))
        Assert.StartsWith("Successfully Exported!", texts(2))
        AssertForm("29556677889", "Cauvery Distributors", 4)
        Assert.Equal({0.0, 5.0, 14.5}, Sql("select TAXPERC from vat_register order by 1").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))))
        Dim xml As New XmlDocument
        xml.Load(Path.Combine(apppath, "FormValues.xml"))
        Assert.Equal("1500.00", xml.DocumentElement("INTERSTATPUR").InnerText)
        DisposeMain()

        texts = GenerateApril("TRAC", "rpostracdb")
        Assert.Equal(1, texts.Count)
        Assert.StartsWith("Successfully Exported!", texts(0))
        AssertForm("29334455667", "Nandi Hills Traders", 5)
        Assert.Equal({0.0, 5.0, 14.5}, Sql("select TAXPERC from vat_register order by 1").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))))
    End Sub
End Class
