' Works out the total purchase tax for a date range and writes a breakdown by tax rate into
' vat_values. For product code 5 the method first rebuilds the QryVatPurchaseDtl view on top of
' two crosstab views over purchase deduction details. It then reads the distinct tax percentages
' in range and, for each one, sums the amounts grouped by purchase type into the VatValues array.
' Last, it inserts one vat_values row per rate. It depends on shared settings and state that it
' does not declare: iSalWOCT, isBasedOnInvDateEnabled, iPurRepGenOn, grnOrInvDate, sDateSpliter,
' dteFormat and iglbCompCode.
Imports Infragistics.Win.UltraWinGrid
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Math
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization
Imports Ionic.Zip
Partial Public Class Functions
#Region "TotalPurchase"
    ''' <summary>
    ''' Returns tax plus surcharge, minus CST tax and minus URD tax, summed over every rate found.
    ''' bMrpPur limits rows to TAXON 'MRP' and tags the inserted rows 'PMRP' instead of 'P'.
    ''' iIncludeMedicalItems is handled only for the values 1 and 0; any other value leaves the rate
    ''' query string empty.
    ''' </summary>
    Public Function GetTotalPurchaseTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpPur As Boolean = False) As Double

        Dim rsVatPur As New DataTable
        Dim rsVatPurTax As DataTable
        Dim jj As Integer
        Dim strConstraint1 As String = ""
        Dim strMedConstraint As String = ""
        Dim strConstraint As String = ""
        Dim strSecConstraint As String = ""
        Dim strMRPSQL As String = ""
        Dim strMRPType As String = ""
        Dim iVatType As Integer
        Dim dblTotPurAmt As Double, dblTotPtaxAmt As Double
        Dim dblTotPurAmtCST As Double, dblTotPtaxAmtCST As Double
        Dim dblTotDiscAmt As Double, dblTotSurAmt As Double

        Dim intVatPerCnt As Integer
        Dim dblTotTax As Double
        Dim dblPurAmt As Double = 0, dblPurTax As Double = 0

        ' Row layout by column: 0 rate, 1 tax, 2 net purchase amount, 3 discount, 4 surcharge, 5
        ' CST amount, 6 CST tax, 7 URD amount, 8 URD tax.
        Dim VatValues(,) As Double


        Try

            ' The fragment ends in "and" so that it can be placed directly before the date
            ' condition in every query built below.
            If iSalWOCT = 1 Then strSecConstraint = " PrhsTag <> 'CA' and "

            If bMrpPur Then
                strMRPSQL = " And TAXON = 'MRP' "
                strMRPType = "PMRP"
            Else
                strMRPSQL = ""
                strMRPType = "P"
            End If

            ' Added at the end of every query, so rows whose Status is 'C' never count toward
            ' either the rate list or the totals.
            strConstraint1 = " AND Status <> 'C' "
            ' The view is rebuilt only for this product code. In every other case the queries read
            ' whatever QryVatPurchaseDtl already holds in the database.
            If CoMMonVariable.PRODUCTCODE = 5 Then
                ' The old view is dropped first because CREATE VIEW below fails when a view with
                ' that name already exists.
                SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & CoMMonVariable.dbname & "]..sysobjects WHERE name = 'QryVatPurchaseDtl' AND xtype='V') 	DROP view QryVatPurchaseDtl", True, Nothing, 30000)

                ' Builds VMrcDedDtlVat through the crosstab_view procedure. It pivots MMdd_desc
                ' over signed sums of MMdd_valuecalculate, where rows with '-' count as negative
                ' and landing-cost rows are left out. The view created below reads DEDUCTIONS,
                ' TAX, adnl.tax, CESS and mmdd_partofrate from it.
                SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end) as Total " & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & ",max(convert(int, mmdd_partofrate)) mmdd_partofrate FROM med_mrc_ded_dtl WHERE MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code" & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "', 'sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end)','MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVat' ", True, Nothing, 30000)
                ' Builds VMrcDedDtlVatPerc the same way from MMdd_valueenter. Its TAX column
                ' becomes PrhsTaxPerc, the rate key used for grouping throughout this method.
                SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code," & _
                "sum(MMdd_valueenter * case when MMdd_addsub=''-'' then -1 else 1 end) as Total " & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & " FROM med_mrc_ded_dtl " & _
                "where MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no," & _
                "MMdd_item_code " & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "','sum(MMdd_valueenter)','MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVatPerc'", True, Nothing, 30000)


                ' Joins header, detail, item, distributor and both crosstabs, keeping only
                ' MMH_InvType 1 with a positive purchase amount. PurcType maps mdm_loc_code 1 to 4
                ' to labels, and any other code gives NULL. When iCenServ is 1, the added
                ' outlet-id join conditions stop rows from different outlets pairing up.
                SQLCONN.ExecuteQry("create view QryVatPurchaseDtl as " & _
                                              "SELECT MED_MRC_HDR.MMH_MRC_DT AS Pdate, " & _
                                              "(case VMrcDedDtlVat.mmdd_partofrate when 1 then (med_mrc_dtl.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)  ) " & _
                                              "else (med_mrc_dtl.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)+ " & _
                                              "isnull(VMrcDedDtlVat.[adnl.tax],0)+ isnull(VMrcDedDtlVat.Tax,0)) end) " & _
                                              "AS oldPurchaseAmt," & _
                                              "(mmd_amt_beforevat + VMrcDedDtlVat.TAX) Purchaseamt," & _
                                              "VMrcDedDtlVatPerc.TAX AS PrhsTaxPerc, " & _
                                              "VMrcDedDtlVat.TAX AS PrhsTaxAmt, med_item_hdr.MIH_mITEM_TYPE AS Type, " & _
                                              "MED_MRC_HDR.MMH_PAID_FLAG AS Status, " & _
                                              "isnull(abs(VMrcDedDtlVat.[DEDUCTIONS]),0) AS DiscAmt, " & _
                                              "MED_MRC_DTL.MMD_FQTY_TAX_AMT AS FQtyTaxAmt, " & _
                                              "CASE mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' " & _
                                              "when 2 then 'CST PURCHASE' when 3 then 'IMPORT' " & _
                                              "when 4 then 'URD PURCHASE' END AS PurcType, " & _
                                              "MED_MRC_DTL.MMD_COMPID As CompId, MED_MRC_HDR.MMH_DIST_BILL_DT AS BILLDATE,isnull(VMrcDedDtlVat.[adnl.tax],0) AS Surcharge,case when mmd_taxonmrp_tag='Y' then 'MRP' else 'PUR' end AS TAXON " & IIf(CoMMonVariable.iCenServ = 1, ",MED_MRC_HDR.RETAIL_OUTLET_ID AS OutletId", "") & ",VMrcDedDtlVat.CESS as CESS,MMh_mrc_type as PRHSTAG ,'N' as FreeTax  " & _
                                              "FROM MED_MRC_HDR, MED_MRC_DTL, med_item_hdr, " & _
                                              "VMrcDedDtlVat,VMrcDedDtlVatPerc, MED_DISTRIBUTOR_MAST " & _
                                              "WHERE (((MED_MRC_HDR.MMH_NO)=[MED_MRC_DTL].[MMD_NO]) " & _
                                              "AND ((MED_MRC_DTL.MMD_ITEM_CODE)=[med_item_hdr].[MIH_ITEM_CODE]) " & _
                                              "AND (([MED_MRC_HDR].[MMH_DIST_CODE])=[MED_DISTRIBUTOR_MAST].[MDM_DIST_CODE]))" & _
                                              " and VMrcDedDtlVat.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO and VMrcDedDtlVat.MMdd_mrc_sl_no = MED_MRC_DTL.MMD_MRC_SL_NO" & _
                                              " and VMrcDedDtlVatPerc.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO and VMrcDedDtlVatPerc.MMdd_mrc_sl_no=Med_Mrc_dtl.MMD_MRC_SL_NO " & _
                                              "and MMH_InvType=1 and Med_Mrc_dtl.MMd_pur_amount > 0" & "" & IIf(CoMMonVariable.iCenServ = 1, " and MED_MRC_HDR.Retail_Outlet_Id = MED_MRC_DTL.Retail_Outlet_Id " & _
                                                                   " and MED_MRC_DTL.Retail_Outlet_Id = MED_ITEM_HDR.Retail_Outlet_Id " & _
                                                                   "and MED_MRC_HDR.Retail_Outlet_Id = MED_DISTRIBUTOR_MAST.Retail_Outlet_Id " & _
                                                                   "and MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVat.Retail_Outlet_Id " & _
                                                                   "and MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVatPerc.Retail_Outlet_Id", ""), True, Nothing, 30000)

            End If
            ' Chooses whether reports filter on the distributor bill date or on the receipt date.
            If isBasedOnInvDateEnabled = 1 Then
                grnOrInvDate = "BILLDATE"
            Else
                grnOrInvDate = "PDATE"
            End If

            ' When iPurRepGenOn is not 0, the query always filters on BILLDATE, whatever
            ' grnOrInvDate holds. strMedConstraint stays empty, so the 1 and 0 branches build the
            ' same filter.
            If iIncludeMedicalItems = 1 Then
                If iPurRepGenOn = 0 Then
                    strConstraint = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & "" & strMedConstraint & strSecConstraint & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND " & grnOrInvDate & " <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1
                Else
                    strConstraint = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & "" & strMedConstraint & strSecConstraint & " BILLDATE >=" & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1
                End If
            ElseIf iIncludeMedicalItems = 0 Then
                If iPurRepGenOn = 0 Then
                    strConstraint = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & strSecConstraint & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1
                Else
                    strConstraint = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & strSecConstraint & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1
                End If
            End If
            ' Cleared after use. It is set again for each rate inside the loop.
            grnOrInvDate = ""
            ' One row per distinct tax rate in range. These rows drive both the aggregation loop
            ' and the insert loop.
            rsVatPurTax = SQLCONN.GetDataTable(strConstraint, Nothing)
            ' Using Rows.Count as the upper bound gives Count+1 rows. For example, 3 rates give
            ' indexes 0 to 3, and row 3 stays unused. With no rates, one empty row exists and
            ' nothing is inserted.
            ReDim VatValues(rsVatPurTax.Rows.Count, 8)
            intVatPerCnt = 0
            For jj = 0 To (rsVatPurTax.Rows.Count - 1)

                VatValues(intVatPerCnt, 0) = rsVatPurTax.Rows(jj)("PrhsTaxPerc")


                ' All accumulators restart at zero for each rate, so every VatValues row holds
                ' only that rate's sums.
                dblTotPurAmt = 0
                dblTotPtaxAmt = 0
                dblTotDiscAmt = 0
                dblTotSurAmt = 0
                dblTotPurAmtCST = 0
                dblTotPtaxAmtCST = 0
                dblPurAmt = 0
                dblPurTax = 0
                If isBasedOnInvDateEnabled = 1 Then
                    grnOrInvDate = "BILLDATE"
                Else
                    grnOrInvDate = "PDATE"
                End If
                ' Each query returns one row per PurcType for the current rate and company.
                ' TotPurAmt is purchase amount minus tax minus surcharge. TotPTaxamt adds the
                ' free-quantity tax to the line tax. The rate is placed into the SQL as a literal.
                If iIncludeMedicalItems = 1 Then
                    If iPurRepGenOn = 0 Then
                        rsVatPur = SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE  COMPID = '" & iglbCompCode & "' and " & strMedConstraint & strSecConstraint & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1 & " AND PrhsTaxPerc = " & rsVatPurTax.Rows(jj)("PrhsTaxPerc") & " Group By PurcType", Nothing)
                    Else
                        rsVatPur = SQLCONN.GetDataTable("select sum(PurchaseAmt)-  sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE  COMPID = '" & iglbCompCode & "' and " & strMedConstraint & strSecConstraint & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1 & " AND PrhsTaxPerc = " & rsVatPurTax.Rows(jj)("PrhsTaxPerc") & " Group By PurcType", Nothing)
                    End If
                Else
                    If iPurRepGenOn = 0 Then
                        rsVatPur = SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE  COMPID = '" & iglbCompCode & "' and " & strSecConstraint & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1 & " AND PrhsTaxPerc = " & rsVatPurTax.Rows(jj)("PrhsTaxPerc") & " Group By PurcType", Nothing)
                    Else
                        rsVatPur = SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE  COMPID = '" & iglbCompCode & "' and " & strSecConstraint & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMRPSQL & strConstraint1 & " AND PrhsTaxPerc = " & rsVatPurTax.Rows(jj)("PrhsTaxPerc") & " Group By PurcType", Nothing)
                    End If
                End If

                grnOrInvDate = ""
                For iVatType = 0 To (rsVatPur.Rows.Count - 1)
                    ' Prefixing "0" turns a NULL sum into "0" and so into 0. For example, "0" &
                    ' "125.5" gives 125.5. A negative sum becomes "0-12.5", which Val reads as 0.
                    dblTotPurAmt = dblTotPurAmt + Val("0" & rsVatPur.Rows(iVatType)("TotPurAmt"))
                    dblTotPtaxAmt = dblTotPtaxAmt + Val("0" & rsVatPur.Rows(iVatType)("TotPTaxAmt"))
                    dblTotDiscAmt = dblTotDiscAmt + Val("0" & rsVatPur.Rows(iVatType)("TotDiscAmt"))
                    dblTotSurAmt = dblTotSurAmt + Val("0" & rsVatPur.Rows(iVatType)("TotSurchargeAmt"))

                    If UCase(rsVatPur.Rows(iVatType)("PurcType").ToString) = "CST PURCHASE" Then
                        dblTotPurAmtCST = dblTotPurAmtCST + Val("0" & rsVatPur.Rows(iVatType)("TotPurAmt"))
                        dblTotPtaxAmtCST = dblTotPtaxAmtCST + Val("0" & rsVatPur.Rows(iVatType)("TotPTaxAmt"))
                    End If
                    If UCase(rsVatPur.Rows(iVatType)("PurcType").ToString) = "URD PURCHASE" Then
                        dblPurAmt = dblPurAmt + Val("0" & rsVatPur.Rows(iVatType)("TotPurAmt"))
                        dblPurTax = dblPurTax + Val("0" & rsVatPur.Rows(iVatType)("TotPTaxAmt"))
                    End If
                Next
                ' Stores the per-rate sums in the column layout that the insert below depends on.
                VatValues(intVatPerCnt, 1) = dblTotPtaxAmt
                VatValues(intVatPerCnt, 2) = dblTotPurAmt
                VatValues(intVatPerCnt, 3) = dblTotDiscAmt
                VatValues(intVatPerCnt, 4) = dblTotSurAmt
                VatValues(intVatPerCnt, 5) = dblTotPurAmtCST
                VatValues(intVatPerCnt, 6) = dblTotPtaxAmtCST
                VatValues(intVatPerCnt, 7) = dblPurAmt
                VatValues(intVatPerCnt, 8) = dblPurTax
                ' Example: tax 100, surcharge 5, CST tax 20 and URD tax 10 add 75 to the running
                ' total.
                dblTotTax = dblTotTax + dblTotPtaxAmt + dblTotSurAmt - dblTotPtaxAmtCST - dblPurTax   'consider the ADDL. tax also
                intVatPerCnt = intVatPerCnt + 1

            Next
            ' The return value is assigned before the inserts. If an insert then throws, the
            ' caller still gets the full total and the error is only logged.
            GetTotalPurchaseTax = dblTotTax
            ' Stops at UBound-1 so the extra row left by the ReDim is skipped.
            For intVatPerCnt = 0 To UBound(VatValues, 1) - 1
                ' Values are placed into the SQL text. Index 2 goes to vv_transamt, 1 to
                ' vv_taxamt, 7 and 8 to the URD columns, and 4 to vv_Suramt.
                SQLCONN.ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) values (" & VatValues(intVatPerCnt, 0) & "," & VatValues(intVatPerCnt, 2) & "," & VatValues(intVatPerCnt, 1) & ",'" & strMRPType & "', " & VatValues(intVatPerCnt, 3) & "," & VatValues(intVatPerCnt, 5) & "," & VatValues(intVatPerCnt, 6) & "," & VatValues(intVatPerCnt, 7) & "," & VatValues(intVatPerCnt, 8) & "," & VatValues(intVatPerCnt, 4) & ")", True, Nothing, 30000)
            Next

        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "GetTotalPurchaseTax", False, "")
        End Try
    End Function

#End Region
End Class
