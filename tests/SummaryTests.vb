Imports System.Text.RegularExpressions
Imports VATGenerator

Public Class SummaryTests
    Inherits MainWindowTests

    <Fact>
    Public Sub VatSummaryButtonWritesTheMonthsTablesAndShowsThem()
        StartAs("RPOS6", "rpos6db", "1")
        UseState("TAMILNADU")
        Dim f = OpenMain()
        SetPeriod(f, New Date(2024, 4, 1), New Date(2024, 4, 30))
        ' With 14.5 out of the register (the form load puts it back), its figures move to the other-rate rows.
        Sql("delete from vat_register where TAXPERC = 14.5")
        ' A purchase return line without deduction rows has no rate in the view: it counts at rate 0.
        Sql("insert into qryvatpurchaseretdtl values ('2024-04-25', '2024-04-26', 1, NULL, 40, 0, 0, 0, 'LOCAL PURCHASE', 'PUR', 'N')")
        Dim title As String = Nothing
        Dim failure As Exception = Nothing
        ' Presses the button and returns each table row as its cells' texts joined with "|".
        Dim summary = Function()
                          Answer(Sub() f.cmdVatsummary.PerformClick(),
                                 onDialog:=Sub(d)
                                               Dim s = DirectCast(d, frmVatSummary)
                                               Try
                                                   title = s.Text
                                                   s.cmdPrint.PerformClick()
                                                   s.cmdprintpreview.PerformClick()
                                               Catch ex As Exception
                                                   failure = ex
                                               Finally
                                                   s.Button3.PerformClick()
                                               End Try
                                           End Sub)
                          Return Regex.Matches(File.ReadAllText(Path.Combine(apppath, "VatSummary.html")), "<tr>(.*?)</tr>", RegexOptions.IgnoreCase).Cast(Of Match).
                              Select(Function(m) String.Join("|", Regex.Split(m.Groups(1).Value, "<[^>]*>").Select(Function(c) c.Trim).Where(Function(c) c <> ""))).ToList
                      End Function
        Dim rows As List(Of String)
        Try
            rows = summary()
            Assert.True(failure Is Nothing, failure?.ToString)
            Assert.Equal("VATGen Vat forms & E-filling [ VatSummary ]", title)
            Assert.True(f.Visible And f.cmdVatsummary.Enabled)

            ' Sales of company 1 in April 2024 net of tax (CST sales 1000 / 50 at 5% counted again in the CST rows),
            ' returns net of tax (the purchase return 200 / 29 at 14.5% is a CST one); cancelled bills are hidden.
            Assert.Equal({"Total sales (Local+CST) amount|6900|605|700|68|6200|537",
                          "Total Purchase (Local+CST) amount|13900|1425|790|73|13110|1352",
                          "Local 5%|2400|120|200|10|2200|110", "CST 5%|1000|50|0|0|1000|50",
                          "Other tax local sales|3000.00|435|400|58|2600|377", "Other tax CST sales|0.00|0|0|0|0|0",
                          "Local excempted sales|500.00|NIL|100|NIL|400|NIL", "CST excempted sales|0.00|NIL|0|NIL|0|NIL",
                          "Total|6900.00|605|700|68|6200|537",
                          "Local 0%|600|0|90|0|510|0", "CST 0%|0|0|0|0|0|0",
                          "Local 5%|4300|215|300|15|4000|200", "CST 5%|1000|50|0|0|1000|50",
                          "Other tax local purchase|6000|870|200|29|5800|841", "Other tax CST purchase|2000|290|200|29|1800|261",
                          "Local excempted purchase|600|NIL|90|NIL|510|NIL", "CST excempted purchase|0|NIL|0|NIL|0|NIL",
                          "Total|13900|1425|790|73|13110|1352"},
                         rows.Where(Function(r) Not r.StartsWith("Total payable") And Char.IsLetter(r(0)) And r.Contains("|") And Not r.Contains("amt")))
            ' Payable: sales less purchases; the net columns take each side net of its returns.
            Assert.Equal("Total payable tax  amount|-7000|-820|-90|-5|-6910|-815", rows.Single(Function(r) r.StartsWith("Total payable")))

            ' With 5 out of the register too, the other-rate rows add up both rates.
            Sql("delete from vat_register where TAXPERC = 5")
            rows = summary()
            Assert.Equal({"Other tax local sales|5400.00|555|600|68|4800|487", "Other tax CST sales|1000.00|50|0|0|1000|50",
                          "Other tax local purchase|10300|1085|500|44|9800|1041", "Other tax CST purchase|3000|340|200|29|2800|311"},
                         rows.Where(Function(r) r.StartsWith("Other tax")))
        Finally
            Sql("delete from qryvatpurchaseretdtl where ptaxperc is null")
            Sql("insert into vat_register (TAXPERC) values (5), (14.5)")
        End Try
    End Sub
End Class
