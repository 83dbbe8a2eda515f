' Builds a per-tax-rate summary of sales for a date range and returns the total tax plus surcharge
' across all rates. A first query lists the distinct TaxPerc values that match the filters. For
' each rate, a second query sums the amounts grouped by SlsType and PrhsType, and those sums are
' added into one row of a two-dimensional array. Each array row is then written to vat_values,
' tagged 'S' or 'SMRP'. Both queries must apply the same filters so that each rate's sums match
' the rate list.
Partial Public Class Functions

Public Function GetTotalSalesTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpSal As Boolean = False) As Double
        Dim iTaxArr(,) As Double
        Dim TotTaxAmt1, TotSlsAmt1, TotSDiscAmt, TotInctaxamt, TotSurchargeAmt, TotSaleInterStateAmt, TotSaleInterStateTaxAmt, TotPurchInterStateAmt, TotPurchInterStateTaxAmt As Double
        Dim typeDataTable As DataTable
        Dim typeDataTable1 As New DataTable
        Dim TotTaxAmt, TotSlsAmt As Double
        Dim iTax As Integer
        Dim ArrFlag As Integer
        Dim sSqlQuery As String = ""
        Dim blSaletype As String = ""
        Dim sSaleTypecollection, sVatTag, sTaxon As String
        Dim i As Integer, TMrpval, TMrpTAX As Double
        Try
            ' When iSalWOCT is 1, rows with BillType 'CT' are left out of both the rate list and
            ' the per-rate sums.
            If iSalWOCT = 1 Then
                sSaleTypecollection = " BillType <> 'CT' And "
            Else
                sSaleTypecollection = ""
            End If

            ' With bMrpSal set, only rows with TAXON 'MRP' are counted, and the inserted rows are
            ' tagged 'SMRP' instead of 'S'.
            If bMrpSal Then
                sTaxon = " And TAXON = 'MRP' "
                sVatTag = "SMRP"
            Else
                sTaxon = ""
                sVatTag = "S"
            End If

            ' Rows with Status 'C' are left out of both queries.
            Dim sIdocstatus = " and Status <> 'C' "

            If iIncludeMedicalItems = 1 Then
                sSqlQuery = "SELECT DISTINCT TaxPerc From QryVATSalesDtl WITH (NOLOCK) Where  COMPID = '" & iglbCompCode & "' and " & blSaletype & sSaleTypecollection & " SDATE >=" & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SDate <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sTaxon & sIdocstatus
            ElseIf iIncludeMedicalItems = 0 Then
                sSqlQuery = "SELECT DISTINCT TaxPerc From QryVATSalesDtl WITH (NOLOCK) Where  COMPID = '" & iglbCompCode & "' and " & sSaleTypecollection & " SDATE >=" & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SDate <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sTaxon & sIdocstatus
            End If

            typeDataTable = SQLCONN.GetDataTable(sSqlQuery, Nothing)

            ' The array gets Rows.Count+1 rows and columns 0 to 11. The columns hold: 0 rate, 1
            ' tax, 2 net sales, 3 discount, 4 Inctaxamt, 5 surcharge, 6/7 CST sale amount/tax, 8/9
            ' CST purchase amount/tax, 10/11 MRP value/tax. The extra last row stays zero and is
            ' never inserted.
            ReDim iTaxArr(typeDataTable.Rows.Count, 11)
            ArrFlag = 0

            For i = 0 To typeDataTable.Rows.Count - 1
                iTaxArr(ArrFlag, 0) = CDbl(typeDataTable.Rows(i).Item("TaxPerc"))

                ' These per-rate sums restart at zero for each rate. TotTaxAmt and TotSlsAmt are
                ' not reset, so they carry across all rates.
                TotTaxAmt1 = 0
                TotSlsAmt1 = 0
                TotSDiscAmt = 0
                TotSurchargeAmt = 0
                TotInctaxamt = 0
                TotSaleInterStateAmt = 0
                TotSaleInterStateTaxAmt = 0
                TotPurchInterStateAmt = 0
                TotPurchInterStateTaxAmt = 0
                TMrpval = 0
                TMrpTAX = 0

                If iIncludeMedicalItems = 1 Then
                    ' TotSlsAmt is net of tax and surcharge. For example, SlsAmount 118, SlsTaxAmt
                    ' 15 and Surcharge 3 give 100.
                    typeDataTable1 = SQLCONN.GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, sum(SlsTaxAmt) as TotSTaxamt, sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType,sum(mrpValue) as mrpval,sum(mrpTaxvalue) as mrptax from qryVATSalesDtl WHERE  COMPID = '" & iglbCompCode & "' and " & blSaletype & sSaleTypecollection & " sdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and sdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sTaxon & sIdocstatus & " AND TaxPerc = " & typeDataTable.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", Nothing)
                Else
                    typeDataTable1 = SQLCONN.GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, sum(SlsTaxAmt) as TotSTaxamt, sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType,sum(mrpValue) as mrpval,sum(mrpTaxvalue) as mrptax from qryVATSalesDtl WHERE  COMPID = '" & iglbCompCode & "' and " & sSaleTypecollection & " sdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and sdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sTaxon & sIdocstatus & "  AND TaxPerc = " & typeDataTable.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", Nothing)
                End If

                For iTax = 0 To typeDataTable1.Rows.Count - 1
                    ' A group is skipped entirely if any of these four sums is DBNull. Surcharge
                    ' and the MRP sums are not checked here.
                    If Not (IsDBNull(typeDataTable1.Rows(iTax).Item("TotSlsAmt")) Or IsDBNull(typeDataTable1.Rows(iTax).Item("TotSTaxamt")) Or IsDBNull(typeDataTable1.Rows(iTax).Item("TotSDiscamt")) Or IsDBNull(typeDataTable1.Rows(iTax).Item("TotIncTaxAmt"))) Then

                        TotTaxAmt1 = TotTaxAmt1 + typeDataTable1.Rows(iTax).Item("TotSTaxAmt")
                        TotSlsAmt1 = TotSlsAmt1 + typeDataTable1.Rows(iTax).Item("TotSlsAmt")
                        TotSDiscAmt = TotSDiscAmt + typeDataTable1.Rows(iTax).Item("TotSDiscAmt")
                        TotInctaxamt = TotInctaxamt + typeDataTable1.Rows(iTax).Item("TotIncTaxamt")
                        TotSurchargeAmt = TotSurchargeAmt + typeDataTable1.Rows(iTax).Item("TotSurchargeAmt")
                        TMrpval = TMrpval + typeDataTable1.Rows(iTax).Item("mrpval")
                        TMrpTAX = TMrpTAX + typeDataTable1.Rows(iTax).Item("mrpTAX")
                        ' UCase makes the match case-insensitive. The sale and purchase checks are
                        ' independent, so one group can be added to both the CST sale and CST
                        ' purchase totals.
                        If UCase(typeDataTable1.Rows(iTax).Item("SlsType")) = "CST SALES" Then
                            TotSaleInterStateTaxAmt = TotSaleInterStateTaxAmt + typeDataTable1.Rows(iTax).Item("TotSTaxAmt")
                            TotSaleInterStateAmt = TotSaleInterStateAmt + typeDataTable1.Rows(iTax).Item("TotSlsAmt")

                        End If

                        If UCase(typeDataTable1.Rows(iTax).Item("PrhsType")) = "CST PURCHASE" Then
                            TotPurchInterStateTaxAmt = TotPurchInterStateTaxAmt + typeDataTable1.Rows(iTax).Item("TotSTaxAmt")
                            TotPurchInterStateAmt = TotPurchInterStateAmt + typeDataTable1.Rows(iTax).Item("TotSlsAmt")
                        End If
                    End If
                Next

                ' The running total includes surcharge. For example, a 5% rate with tax 10 and
                ' surcharge 1, plus a 12% rate with tax 24 and no surcharge, gives 35.
                TotTaxAmt = TotTaxAmt + TotTaxAmt1 + TotSurchargeAmt
                TotSlsAmt = TotSlsAmt + TotSlsAmt1

                iTaxArr(ArrFlag, 1) = TotTaxAmt1

                iTaxArr(ArrFlag, 2) = TotSlsAmt1

                iTaxArr(ArrFlag, 3) = TotSDiscAmt
                iTaxArr(ArrFlag, 4) = TotInctaxamt

                iTaxArr(ArrFlag, 5) = TotSurchargeAmt

                iTaxArr(ArrFlag, 6) = TotSaleInterStateAmt
                iTaxArr(ArrFlag, 7) = TotSaleInterStateTaxAmt
                iTaxArr(ArrFlag, 8) = TotPurchInterStateAmt
                iTaxArr(ArrFlag, 9) = TotPurchInterStateTaxAmt

                iTaxArr(ArrFlag, 10) = TMrpval
                iTaxArr(ArrFlag, 11) = TMrpTAX
                ArrFlag = ArrFlag + 1

            Next i

            ' The return value is set before the inserts, so a failed insert still returns this
            ' total. A failure before this point returns the Double default of 0.
            GetTotalSalesTax = TotTaxAmt

            ' UBound gives the first dimension's upper bound, which equals Rows.Count, so the loop
            ' stops just before the unused last row. In the insert, vv_transamt takes column 2,
            ' vv_taxamt takes column 1 and vv_Suramt takes column 5.
            For i = 0 To UBound(iTaxArr) - 1
                Dim inputs = "insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_discamt, vv_Inctaxamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt,vv_mrpval,vv_mrptax) values (" & iTaxArr(i, 0) & "," & iTaxArr(i, 2) & "," & iTaxArr(i, 1) & ",'" & sVatTag & "', " & iTaxArr(i, 3) & ", " & iTaxArr(i, 4) & "," & iTaxArr(i, 6) & "," & iTaxArr(i, 7) & "," & iTaxArr(i, 8) & "," & iTaxArr(i, 9) & "," & iTaxArr(i, 5) & "," & iTaxArr(i, 10) & "," & iTaxArr(i, 11) & ")"
                ' The inserts run one at a time. An exception stops the loop, so rates after the
                ' failing one are not written.
                SQLCONN.ExecuteQry(inputs, True, Nothing, 30000)
            Next

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller only sees the returned total.
            ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "GetTotalSalesTax", False, "")
        End Try
    End Function

End Class
