Imports VATGenerator

Public Class Rpos7Tests
    Inherits MainWindowTests

    ''' <summary>
    ''' RPOS7 rebuilds its purchase views from the base tables on every Generate; both runs give the
    ''' figures of seed-rpos7.sql's April receipts and returns (sales come from the sales view).
    ''' </summary>
    <Fact>
    Public Sub GenerateTwiceFillsTheFormFromTheRebuiltViews()
        StartAs("RPOS7", "rpos7db", "1")
        UseState("TAMILNADU")
        Dim folder = Path.Combine(apppath, "Monthly_vat", "01Apr2024_30Apr2024_Compid_1")
        Dim f = OpenMain()
        SetPeriod(f, New Date(2024, 4, 1), New Date(2024, 4, 30))
        Tick(f, "FORM_I.xls")
        For run = 1 To 2
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Dim texts = Answer(Sub() f.cmdExport.PerformClick())
            Assert.Equal(1, texts.Count)
            Assert.StartsWith("Successfully Exported!", texts(0))
            ' 5%: 2000 + 1000 CST + 500 URD + 800 MRP, tax 100 + 50 + 25 + 40; 14.5%: 4020 - 20 Adnl.Tax + 2000,
            ' tax 580 + 290 (BDH10408 is cancelled); exempt KPD10406 600; return PR10401 300; 120 + 435 - 215 - 870.
            Assert.Equal({4300.0, 215, 6000, 870, 600, 300, 2400, 435, -530},
                         Cells(Path.Combine(folder, "FORM_I.xls"), "RETURN", "B9", "C9", "B10", "C10", "B11", "C13", "D9", "E10", "E14").Select(Function(v) CDbl(v)))
        Next
    End Sub
End Class
