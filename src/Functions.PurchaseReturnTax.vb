' Computes the tax on purchase returns, plus the tax on cancelled purchase bills, for a date
' range. It returns that total and appends a per-rate breakdown to vat_values under the tag PRPC
' or PRPCMRP. When PRODUCTCODE is 5 it first drops and rebuilds a chain of SQL Server views
' through crosstab_view: pivoted deduction views feed the return detail view, the purchase and
' return report views and a per-line purchase tax view. It then reads qryVATPurchaseRetDtl and
' qryVATPurchaseDtl rate by rate, holds the totals in two arrays, merges equal rates through the
' scratch table tblTotPurRet and writes the merged rows out. Class-level state drives every step,
' among them SQLCONN, dbname, iCenServ, iglbCompCode, sDateSpliter, dteFormat and the hide and
' date-basis switches.
Partial Public Class Functions

#Region "Purchase Return"
    ''' <summary>
    ''' dtpFrom and dtpTo bound every date filter inclusively, and bMrpPur adds TAXON = 'MRP' to
    ''' each detail query and switches the stored tag. For each rate, the result adds tax plus
    ''' surcharge minus CST tax minus URD tax, first for returns and then for cancelled bills. If an
    ''' exception is caught before the total is copied into dTotRetTax, the method returns 0.
    ''' </summary>
    Function GetPrhsReturnTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpPur As Boolean = False) As Double
        '*  Purpose         : Code for Returning VAt for Purchase Return
        'variables for storing the value  of the amount fetched from database 
        Dim dRPercCancnOrg(,) As Double
        ' dRPercrorg holds the same nine columns for purchase returns. dRPerc holds the rates
        ' merged from both, and its slots 7 and 8 carry URD tax and then URD amount, the reverse
        ' order of the two source arrays.
        Dim dRPercrorg(,) As Double, dRPerc(,) As Double
        ' The dN pair gathers the CST PURCHASE share of a rate, and the dSumCan trio gathers the
        ' cancelled-bill totals; all are zeroed at the top of every rate iteration so one rate
        ' never carries into the next.
        Dim dNTotTaxAmt, dNTotPurAmt, dSumCanPurAmt, dSumCanDisc, dSumCanTaxAmt As Double
        ' Per-rate totals for returns. dTotSurcharge is also reused by the cancelled-bill loop,
        ' which zeroes it again.
        Dim dTotTaxAmt, dTotDiscAmt, dTotPurAmt, dTotSurcharge As Double
        ' The URD PURCHASE share of the current rate; it is subtracted from the tax total just
        ' like the CST share.
        Dim dCnPurAmt, dCnTaxAmt As Double
        ' Running return tax across both loops, starting from 0. Each rate adds its tax plus
        ' surcharge less its CST and URD tax.
        Dim dReturnTax As Double
        ' Copied from dReturnTax only after both loops finish, so an exception before that copy
        ' leaves the returned value at 0.
        Dim dTotRetTax As Double
        Dim dtMain As New DataTable
        Dim dtData As New DataTable
        ' Receives the scratch-table rows grouped by rate, one row per distinct rate across
        ' returns and cancelled bills.
        Dim dtTemp As DataTable
        ' iind walks the rows of dtMain and dtTemp; iTaxPerc is the row written in the per-rate
        ' arrays. It starts at 0 in each loop and grows with iind.
        Dim iind, iTaxPerc14, iTaxPerc As Integer
        'variable for updating the database
        Dim sQry As String = ""
        Dim sTagStr As String = ""
        Dim sInnerQry As String
        sInnerQry = ""
        Dim sSelectQry As String
        Dim strTag As String
        ' SQRYCOND goes after the date conditions, so it must begin with " and" or be empty.
        Dim SQRYCOND As String = ""
        strTag = ""
        If bMrpPur Then
            SQRYCOND = " and TAXON = 'MRP' "
            ' Stored in vv_tag for every row this call inserts into vat_values, so the MRP and
            ' non-MRP runs stay apart.
            strTag = "PRPCMRP"
        Else
            SQRYCOND = ""
            strTag = "PRPC"
        End If
        ' Column type for every column of the scratch table tblTotPurRet.
        Dim dataTypeVal As String
        Dim iCount, iNewCount As Integer
        ' Any exception stops the remaining steps and is only logged; the caller still gets
        ' dTotRetTax as it stood.
        Try

            ' Only when PRODUCTCODE is 5 are the report views dropped and rebuilt here; otherwise
            ' the queries below read the views already in the database as they stand.
            If PRODUCTCODE = 5 Then

                ' CREATE VIEW fails in SQL Server when the name already exists, so each view is
                ' dropped first. The drop must stay ahead of its create.
                SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'QryVATPurchaseRetDtl' AND xtype='V') " & vbTab & _
                                "DROP view QryVATPurchaseRetDtl", True, Nothing, 30000)

                ' crosstab_view receives a grouping query, the aggregate to spread, the column
                ' whose values become columns, the source table and the view name. This one builds
                ' VPurRetDedDtlVat from signed deduction values, where '-' rows count negative: a
                ' '+' Tax row of 45 gives 45 and a '-' discount of 30 gives -30, which the detail
                ' view turns back into 30 through abs.
                SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
                           "" & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "','sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end)','mprdd_desc','med_pr_ded_dtl','VPurRetDedDtlVat'", True, Nothing, 30000)

                ' VPurRetDedHdrVat spreads the entered values (mprdd_valueenter) rather than the
                ' calculated ones, so its Tax column holds the rate a line was entered at. The
                ' detail view reads that column as PTaxPerc. With iCenServ = 1 the outlet id is
                ' part of the grouping, so outlets are not summed together.
                SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
                          "" & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "', 'sum(mprdd_valueenter)','mprdd_caption','med_pr_ded_dtl','VPurRetDedHdrVat'", True, Nothing, 30000)

                ' Builds one row per return line. Both deduction views are left-joined, so a line
                ' with no deduction rows still appears with NULL TaxAmt, DiscAmt and PTaxPerc, and
                ' a Surcharge of 0. Cancelled returns (tag 'C') are left out. Location codes 1 to
                ' 4 map to the PurcType names the loops test; any other code gives NULL.
                SQLCONN.ExecuteQry("create view QryVATPurchaseRetDtl as SELECT MPRH_PR_NO AS PRNo, MPRD_SLNO AS SNo, MPRH_PR_DT AS PRDate, MPRH_DIST_CODE AS DistCode, MPRD_PR_AMOUNT AS PurchaseRetAmt,IH.MIH_MITEM_TYPE AS Type, MPRD_ADJ_DT AS PRADJDT, MPRD_ADJ_AMT AS PRADJAMT, IH.MIH_INCLUSIVETAX AS IncTax, MPRH_compid AS COMPID,CASE DM.mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' when 2 then 'CST PURCHASE' when 3 then 'IMPORT PURCHASE' when 4 then 'URD PURCHASE' END AS PurcType, VPurRetDedDtlVat.Tax AS TaxAmt,isnull(VPurRetDedDtlVat.[adnl.tax],0) AS Surcharge,abs(VPurRetDedDtlVat.[DEDUCTIONS]) AS DiscAmt , VPurRetDedHdrVat.Tax as PTaxPerc " & _
                            ",MPRH_NO AS PRSeqNo,case when mprd_taxonmrp_tag='Y' then 'MRP' else 'PUR' end AS TAXON  " & IIf(iCenServ = 1, ",MED_PR_HDR.RETAIL_OUTLET_ID AS OutletId ", "") & ",VPurRetDedDtlVat.CESS AS CESS,'N' as FreeTax,IH.MIH_ITEM_NAME ITEM_NAME,MPRD_ITEM_QTY QTY,MPRD_MRC_NO PR_PUR_NO, MPRD_BILL_DATE PR_PUR_DATE FROM MED_PR_HDR INNER JOIN MED_PR_DTL ON MPRH_NO=MPRD_NO " & _
                        "INNER JOIN dbo.med_item_hdr IH ON MPRD_ITEM_CODE = IH.MIH_ITEM_CODE " & _
                        "INNER JOIN dbo.med_distributor_mast DM ON DM.MDM_DIST_CODE = MPRH_dist_code " & _
                        "LEFT JOIN VPurRetDedHdrVat AS VPurRetDedHdrVat ON mprh_no=VPurRetDedHdrVat.mprdD_pr_NO  AND mprd_ITEM_CODE=VPurRetDedHdrVat.mprdD_ITEM_CODE AND mprd_slno=VPurRetDedHdrVat.mprdd_pr_SL_NO LEFT JOIN VPurRetDedDtlVat AS VPurRetDedDtlVat ON mprh_no=VPurRetDedDtlVat.mprdD_pr_NO AND mprd_ITEM_CODE=VPurRetDedDtlVat.mprdd_ITEM_CODE AND mprd_slno=VPurRetDedDtlVat.mprdd_pr_SL_NO " & _
                        "WHERE MPRH_INV_TYPE = 1 and MPRH_TAG <> 'C' " & IIf(iCenServ = 1, " and VPurRetDedHdrVat.Retail_Outlet_Id = MED_PR_HDR.Retail_Outlet_Id and VPurRetDedDtlVat.Retail_Outlet_Id = MED_PR_HDR.Retail_Outlet_Id and MED_PR_DTL.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id and DM.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id and IH.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id", ""), True, Nothing, 30000)

                'Added to remove mrp checking in purchase retunr report after gst. Since no need for mrp checking when gst in purchase because no seperate return for mrp
                SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'QryVATPURTNA1' AND xtype='V') " & vbTab & _
                                "DROP view QryVATPURTNA1", True, Nothing, 30000)
                ' Builds QryVATPURTNA1: purchase bills grouped per bill, commodity and rate.
                ' OldPUR_AMT depends on partofrate: basic 1100, deductions -50 and tax 50 give
                ' 1000 when partofrate is 1 and 1050 otherwise. PUR_CATG is 'E' for a local
                ' purchase at rate 0, 'O' for CST and 'R' for the rest. The inner join on the
                ' item's purchase tax code drops items with no matching tax row.
                SQLCONN.ExecuteQry(" CREATE VIEW [dbo].[QryVATPURTNA1] AS " & _
                                "SELECT mmh.mmh_mrc_dt as MRC_DATE,mmh.mmh_dist_bill_no as Inv_No,case WHEN MMh.mmh_paid_flag = 'C' THEN 'C' ELSE mmh.mmh_paid_flag END as status," & _
                                "MDM.MDM_dist_name as DIST_NAME,mdm.MDM_DIST_ADDR1 as Dist_address ,mdm.mdm_vat_tin as VAT_TIN,MMD_COMMODITY_CODE as COM_CODE," & _
                                "SUM(case VMrcDedDtlVat.mmdd_partofrate WHEN 1 THEN (mmd.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)- isnull(VMrcDedDtlVat.Tax,0)-isnull(VMrcDedDtlVat.[Adnl.Tax],0))" & _
                                "ELSE (mmd.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)) END) OldPUR_AMT ,sum(mmd_amt_beforevat) PUR_AMT ,VMrcDedDtlVatPerc.TAX AS PUR_TAX,SUM(VMrcDedDtlVat.TAX) AS PTAX_AMT ,CASE MMH_LOC_CODE  WHEN 1 THEN 'LOCAL PURCHASE' WHEN 2 THEN 'CST PURCHASE' WHEN 3 THEN 'IMPORT' WHEN 4 THEN 'URD PURCHASE' END as PRHSTYPE," & _
                                "case WHEN (MMH_LOC_CODE = 1 AND VMrcDedDtlVatPerc.TAX =0) THEN 'E' ELSE case WHEN MMH_LOC_CODE = 2 THEN 'O' ELSE 'R' END END as PUR_CATG ,MMH.MMH_COMPID as CompId,MMH.MMH_DIST_BILL_DT AS BILL_DATE,MMH.MMH_MRC_TYPE AS PrhsTag,SUM(MMD.MMD_RECD_QTY) AS QTY ,mpoh_po_prefix + CAST(mpoh_po_no as varchar(10)) as Purchaseorder_No,convert(varchar(10),mpoh_po_dt,103) as Purchaseorder_Date,'Nos' as Unit ,'' as Dispatched_Place,mmh.mmh_transport_no as lorry_receipt,'' as Delivery_Date,VMrcDedDtlVatPerc.[Adnl.Tax] SUR_TAX_PER ,(case when mmh.mmh_cform_enabled = 1 then 'FORM-C' else 'NO FORM' end) as FORM_TYPE ,isnull(SUM(VMrcDedDtlVat.[adnl.tax]),0) as SURCHARGE,LVAT.mtm_tngst_rate as Local_Vat,MDM.MDM_STATE as DIST_STATE " & _
                                ",mmh.mmh_transport_dt as LR_date " & _
                                " FROM MED_MRC_HDR as MMh " & _
                                "INNER JOIN Med_Mrc_dtl as MMD ON MMh.MMH_no = MMd.MMd_NO" & _
                                " INNER JOIN med_distributor_mast as MDM ON MDM.MDM_DIST_CODE = MMH.MMH_DIST_CODE" & _
                                " INNER JOIN VMrcDedDtlVat ON VMrcDedDtlVat.mmdd_mrc_no = mmd.MMD_NO" & _
                                "  AND VMrcDedDtlVat.mmdd_mrc_sl_no = mmd.MMD_MRC_SL_NO" & _
                                " INNER JOIN VMrcDedDtlVatPerc ON VMrcDedDtlVatPerc.mmdd_mrc_no = mmd.MMD_NO" & _
                                "  AND VMrcDedDtlVatPerc.mmdd_mrc_sl_no = mmd.MMD_MRC_SL_NO" & _
                                " LEFT JOIN po_mrc_dtl ON mmd.mmd_no = pmd_mrc_no" & _
                                "   AND mmd.mmd_mid_row_id = pmd_row_id" & _
                                "  AND mmd.mmd_item_code = pmd_item_code" & _
                                "  AND pmd_tag = 'P'" & _
                                "LEFT JOIN med_po_hdr ON mpoh_no = pmd_po_no" & _
                                " AND mpoh_tag = 'Y'" & _
                                "INNER JOIN med_item_hdr as MIH ON mih.mih_item_code = mmd.mmd_item_code " & _
                                "Inner JOIN med_tax_mast LVAT ON LVAT.mtm_TAX_CODE = mih_purtax_code" & _
                                " LEFT JOIN med_tax_mast A ON A.mtm_tngst_rate = VMrcDedDtlVatPerc.TAX" & _
                                " AND a.mtm_tax_code = mih_purtax_code" & _
                                " AND MMh.mmh_loc_code = 1" & _
                                " LEFT JOIN med_tax_mast B ON B.MTM_CST_RATE = VMrcDedDtlVatPerc.TAX " & _
                                " AND MMh.mmh_loc_code = 2 " & _
                                " AND b.mtm_tax_code = mih_purtax_code " & _
                                " AND MMh.mmh_cform_enabled = 0" & _
                                " LEFT JOIN med_tax_mast C ON C.MTM_CST_W_CFORM = VMrcDedDtlVatPerc.TAX " & _
                                " AND MMh.mmh_loc_code = 2 " & _
                                " AND c.mtm_tax_code = mih_purtax_code" & _
                                " AND MMh.mmh_cform_enabled = 1" & _
                                " WHERE MMh.mmh_InvType = 1" & _
                                " AND mmd.mmd_pur_amount > 0 " & _
                                " GROUP BY mmh.mmh_mrc_dt,mmh.mmh_dist_bill_no,mmh.mmh_paid_flag,MDM.MDM_dist_name,mdm.MDM_DIST_ADDR1,mdm.mdm_vat_tin,MMH_LOC_CODE,VMrcDedDtlVatPerc.TAX" & _
                                " ,MMH.MMH_COMPID,MMH.MMH_DIST_BILL_DT,MMH.MMH_MRC_TYPE,mpoh_po_prefix,mpoh_po_no" & _
                                ",mpoh_po_dt,MMD_COMMODITY_CODE,mmh.mmh_transport_no " & _
                                ",VMrcDedDtlVatPerc.[Adnl.Tax],VMrcDedDtlVat.[adnl.tax],LVAT.mtm_tngst_rate,MDM.MDM_STATE,mmh_cform_enabled,mmh_transport_dt", True, Nothing, 30000)

                ' Dropped before being recreated for the same reason as the views above.
                SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'QryVATPURRETTNA3' AND xtype='V') " & vbTab & _
                         "DROP view QryVATPURRETTNA3", True, Nothing, 30000)

                ' QRYVATPURRETTNA3 stacks two halves with UNION ALL. The first is live
                ' 'PR'-prefixed returns with a positive amount, tagged 'PR'. The second is
                ' cancelled purchase bills (paid flag 'C'), tagged 'P'. In both halves OldPUR_AMT
                ' is the line amount minus its tax.
                SQLCONN.ExecuteQry(" create VIEW QRYVATPURRETTNA3 " & _
                   "AS SELECT MPRH_PR_DT AS MRC_DATE,MPRD_COMMODITY_CODE AS COM_CODE,sum(mprd_amt_beforevat) PUR_AMT," & _
                   "SUM(MPRD_PR_AMOUNT - VPURRETDEDDTLVAT.TAX) AS OldPUR_AMT,VPURRETDEDHDRVAT.TAX AS PUR_TAX,MDM.MDM_VAT_TIN AS VAT_TIN,SUM(VPURRETDEDDTLVAT.TAX) AS PTAX_AMT,MPRH_COMPID AS COMPID,MPRD_ADJ_DT AS BILL_DATE,'PR' AS TAG,'-' AS PRHSTAG,CASE MDM.MDM_LOC_CODE " & _
                   " WHEN 1 THEN 'LOCAL PURCHASE' WHEN 2 THEN 'CST PURCHASE' WHEN 3 THEN 'IMPORT PURCHASE' " & _
                   vbTab & "ELSE 'UNREGISTERED PURCHASE' END AS PRHSTYPE   FROM MED_PR_HDR INNER JOIN MED_PR_DTL ON MPRH_NO=MPRD_NO INNER JOIN MED_DISTRIBUTOR_MAST AS MDM ON MDM.MDM_DIST_CODE=MPRH_DIST_CODE  INNER JOIN MED_ITEM_HDR AS MIH ON MIH.MIH_ITEM_CODE=MPRD_ITEM_CODE " & _
                   " LEFT JOIN VPURRETDEDHDRVAT AS VPURRETDEDHDRVAT ON MPRH_NO=VPURRETDEDHDRVAT.MPRDD_PR_NO" & _
                   vbTab & "AND MPRD_ITEM_CODE=VPURRETDEDHDRVAT.MPRDD_ITEM_CODE" & _
                   " AND MPRD_SLNO=VPURRETDEDHDRVAT.MPRDD_PR_SL_NO" & _
                   " LEFT JOIN VPURRETDEDDTLVAT AS VPURRETDEDDTLVAT ON MPRH_NO=VPURRETDEDDTLVAT.MPRDD_PR_NO" & _
                   "  AND MPRD_ITEM_CODE=VPURRETDEDDTLVAT.MPRDD_ITEM_CODE" & _
                   vbTab & "AND MPRD_SLNO=VPURRETDEDDTLVAT.MPRDD_PR_SL_NO" & _
                   " WHERE MPRH_INV_TYPE = 1 " & _
                   " AND MPRH_PR_AMT > 0" & _
                   " AND MPRH_TAG<>'C' and MPRH_PR_PREFIX ='PR'" & _
                   " GROUP BY MPRH_PR_DT,MPRD_ADJ_DT,MPRD_COMMODITY_CODE,VPURRETDEDHDRVAT.TAX,MDM.MDM_VAT_TIN,MPRH_COMPID,MDM.MDM_LOC_CODE " & _
                   " UNION ALL" & _
                   " SELECT MMH.MMH_MRC_DT AS MRC_DATE,mmd_commodity_code as COM_CODE,sum(mmd_amt_beforevat) PUR_AMT," & _
                   "SUM(MMD.MMD_PUR_AMOUNT-VMRCDEDDTLVAT.TAX) AS OldPUR_AMT,VMRCDEDDTLVATPERC.TAX AS PUR_TAX,MDM.MDM_VAT_TIN AS VAT_TIN,SUM(VMRCDEDDTLVAT.TAX) AS PTAX_AMT,MMH.MMH_COMPID AS COMPID,MMH.MMH_DIST_BILL_DT AS BILL_DATE,'P' AS TAG,MMH.MMH_MRC_TYPE AS PRHSTAG,CASE MDM.MDM_LOC_CODE  " & _
                   " WHEN 1 " & _
                   vbTab & "THEN 'LOCAL PURCHASE' " & _
                   vbTab & "WHEN 2 " & _
                   vbTab & "THEN 'CST PURCHASE' " & _
                   vbTab & "WHEN 3 " & _
                   vbTab & "THEN 'IMPORT PURCHASE' " & _
                   vbTab & "ELSE 'UNREGISTERED PURCHASE' END AS PRHSTYPE" & _
                   " FROM MED_MRC_HDR AS MMH  " & _
                   " INNER JOIN MED_MRC_DTL AS MMD ON MMH.MMH_NO=MMD.MMD_NO" & _
                   " INNER JOIN MED_DISTRIBUTOR_MAST AS MDM ON MDM.MDM_DIST_CODE=MMH.MMH_DIST_CODE" & _
                   "   INNER JOIN MED_ITEM_HDR AS MIH ON MIH.MIH_ITEM_CODE=MMD.MMD_ITEM_CODE" & _
                   " INNER JOIN VMRCDEDDTLVATPERC ON VMRCDEDDTLVATPERC.MMDD_MRC_NO = MMD.MMD_NO" & _
                   "  AND VMRCDEDDTLVATPERC.MMDD_MRC_SL_NO = MMD.MMD_MRC_SL_NO" & _
                   " LEFT JOIN med_tax_mast A ON A.mtm_tngst_rate = VMrcDedDtlVatPerc.TAX" & _
                   "  AND MMh.mmh_loc_code = 1" & _
                   " LEFT JOIN med_tax_mast B ON B.MTM_CST_RATE = VMrcDedDtlVatPerc.TAX" & _
                   vbTab & "AND MMh.mmh_loc_code = 2 " & _
                   " AND MMh.mmh_cform_enabled = 0" & _
                   " LEFT JOIN med_tax_mast C ON C.MTM_CST_W_CFORM = VMrcDedDtlVatPerc.TAX" & _
                   vbTab & "AND MMh.mmh_loc_code = 2 " & _
                   " AND MMh.mmh_cform_enabled = 1 " & _
                   " INNER JOIN VMRCDEDDTLVAT ON VMRCDEDDTLVAT.MMDD_MRC_NO = MMD.MMD_NO" & _
                   vbTab & "AND VMRCDEDDTLVAT.MMDD_MRC_SL_NO = MMD.MMD_MRC_SL_NO  " & _
                   " WHERE MMH.MMH_PAID_FLAG='C'" & _
                   vbTab & "AND MMH.MMH_INVTYPE=1" & _
                   vbTab & "AND MMD.MMD_PUR_AMOUNT > 0" & _
                   " GROUP BY MMH.MMH_MRC_DT,mmd_commodity_code,VMRCDEDDTLVATPERC.TAX,MDM.MDM_VAT_TIN,MMH.MMH_COMPID,MMH.MMH_DIST_BILL_DT,MMH.MMH_MRC_TYPE,MDM.MDM_LOC_CODE ", True, Nothing, 30000)

                ' QryVATPURUTRA1 is always dropped here, and exactly one of the two creates below
                ' rebuilds it.
                SQLCONN.ExecuteQry(" IF EXISTS (SELECT * FROM sys.views WHERE object_id = OBJECT_ID(N'[dbo].[QryVATPURUTRA1]')) DROP VIEW [dbo].[QryVATPURUTRA1]", True, Nothing, 30000)

                ' VB's And evaluates both counts. The purchase deduction views are rebuilt only
                ' when both the detail and the header deduction tables hold at least one row.
                If SQLCONN.GetValueFromTbl("select count(*) from med_mrc_ded_dtl", True, Nothing, 30) >= 1 And SQLCONN.GetValueFromTbl("select count(*) from med_mrc_ded_hdr", True, Nothing, 30) >= 1 Then

                    ' VMrcHdrHdrVat spreads the bill-level deduction amounts per purchase number
                    ' by caption. The first QryVATPURUTRA1 form reads its [Rounded Off] column.
                    SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT mmdh_mrc_no,sum(mmdh_Amount) as Total FROM med_mrc_ded_Hdr GROUP BY mmdh_mrc_no', 'sum(mmdh_Amount)', 'mmdh_caption', 'med_mrc_Ded_Hdr','VMrcHdrHdrVat'", True, Nothing, 30000)

                    ' VMrcDedDtlVat spreads the signed calculated deduction values per purchase
                    ' line. It also keeps the highest partofrate flag of the line, which
                    ' QryVATPURTNA1 uses to decide whether tax is inside the amount.
                    SQLCONN.ExecuteQry(" EXECUTE crosstab_view 'SELECT mmdd_mrc_no,mmdd_mrc_sl_no,mmdd_item_code " & IIf(iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & ",max(convert(int, mmdd_partofrate)) mmdd_partofrate" & _
                                    " FROM med_mrc_ded_dtl where mmdd_landingcost <> 1 GROUP BY mmdd_mrc_no,mmdd_mrc_sl_no,mmdd_item_code " & IIf(iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "', 'sum(mmdd_valuecalculate * case when mmdd_addsub=''-'' then -1 else 1 end)','mmdd_desc','med_mrc_ded_dtl','VMrcDedDtlVat'", True, Nothing, 30000)

                    ' VMrcDedDtlVatPerc spreads the entered values instead, so its TAX column is
                    ' the line's rate rather than its amount.
                    SQLCONN.ExecuteQry(" EXECUTE crosstab_view 'SELECT mmdd_mrc_no,mmdd_mrc_sl_no,mmdd_item_code " & IIf(iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & _
                                        " FROM med_mrc_ded_dtl where mmdd_landingcost <> 1 GROUP BY mmdd_mrc_no,mmdd_mrc_sl_no,mmdd_item_code " & IIf(iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "','sum(mmdd_valueenter)','mmdd_desc','med_mrc_ded_dtl','VMrcDedDtlVatPerc'", True, Nothing, 30000)

                    ' Dropped so it can be rebuilt from the purchase deduction views just
                    ' recreated.
                    SQLCONN.ExecuteQry(" IF EXISTS (SELECT * FROM sys.views WHERE object_id = OBJECT_ID(N'[dbo].[V_qry_VAT_Kerala_AP]')) DROP VIEW [dbo].[V_qry_VAT_Kerala_AP]", True, Nothing, 30000)

                    ' Builds one row per purchase line, with tax amount, rate, amount before VAT
                    ' (exposed as MMD_PUR_AMOUNT), the old gross amount, surcharge defaulted to 0,
                    ' and cess. Both QryVATPURUTRA1 forms read their figures from it.
                    SQLCONN.ExecuteQry(" Create View V_qry_VAT_Kerala_AP as select VMrcDedDtlVat.mmdd_mrc_no,VMrcDedDtlVat.mmdd_mrc_sl_no,VMrcDedDtlVat.mmdd_item_code,VMrcDedDtlVat.TAX as TAXAMT ,VMrcDedDtlVatPerc.TAX as TAXPERC,MMD.mmd_amt_beforevat MMD_PUR_AMOUNT,MMD.MMD_PUR_AMOUNT as oldMMD_PUR_AMOUNT,MMD_COMMODITY_CODE,MMD.MMD_RECD_QTY,isnull(VMrcDedDtlVat.[adnl.tax],0) as Suramt,VMrcDedDtlVat.CESS as CESS " & _
                                   "from VMrcDedDtlVat inner join VMrcDedDtlVatPerc on VMrcDedDtlVat.mmdd_mrc_no=VMrcDedDtlVatPerc.mmdd_mrc_no and  VMrcDedDtlVat.mmdd_mrc_sl_no = VMrcDedDtlVatPerc.mmdd_mrc_sl_no And VMrcDedDtlVat.mmdd_item_code = VMrcDedDtlVatPerc.mmdd_item_code " & _
                                   "inner join med_mrc_dtl as MMD on VMrcDedDtlVat.mmdd_mrc_no=MMD.MMD_no and VMrcDedDtlVat.mmdd_mrc_sl_no=MMD.MMD_mrc_sl_no and VMrcDedDtlVat.mmdd_item_code=MMD.MMD_item_code  " & _
                                   IIf(iCenServ = 1, " Where VMrcDedDtlVat.Retail_Outlet_Id = VMrcDedDtlVatPerc.Retail_Outlet_Id and VMrcDedDtlVat.Retail_Outlet_Id = MMD.Retail_Outlet_Id", "") & _
                                   " GROUP BY VMrcDedDtlVat.mmdd_mrc_no,VMrcDedDtlVat.mmdd_mrc_sl_no,VMrcDedDtlVat.mmdd_item_code,VMrcDedDtlVat.TAX,VMrcDedDtlVatPerc.TAX,MMD.MMD_PUR_AMOUNT,MMD_COMMODITY_CODE,MMD.MMD_RECD_QTY,VMrcDedDtlVat.[adnl.tax],VMrcDedDtlVat.CESS,MMD.mmd_amt_beforevat", True, Nothing, 30000)

                End If

                ' The combined purchase-and-return form of QryVATPURUTRA1 is chosen only when both
                ' return deduction tables hold a row with a non-zero return number; otherwise the
                ' purchase-only form is built.
                If SQLCONN.GetValueFromTbl("select count(*) from med_pr_ded_dtl  where mprdd_pr_no<>0", True, Nothing, 30) >= 1 And SQLCONN.GetValueFromTbl("select count(*) from med_pr_ded_hdr where mprdh_pr_no<>0", True, Nothing, 30) >= 1 Then

                    ' Rebuilds VPurRetDedDtlVat, because the return half of QryVATPURUTRA1 below
                    ' joins it.
                    SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
                               "" & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "','sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end)','mprdd_desc','med_pr_ded_dtl','VPurRetDedDtlVat'", True, Nothing, 30000)

                    ' Rebuilds VPurRetDedHdrVat; this time the entered values are spread by
                    ' mprdd_desc, and its Tax column is read as the return rate below.
                    SQLCONN.ExecuteQry("EXECUTE crosstab_view 'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
                              "" & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & IIf(iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "', 'sum(mprdd_valueenter)','mprdd_desc','med_pr_ded_dtl','VPurRetDedHdrVat'", True, Nothing, 30000)

                    ' The purchase half keeps bills that are not cancelled, whose distributor's
                    ' cform_config is not 3, and that have a matching line with a positive amount;
                    ' the WHERE on VKAP removes rows the left join leaves unmatched. A 14.5 line
                    ' of 1000 with tax 145 gives PUR_AMT 1145, PUR_12_AMT 1000 and PUR_12_TAXAMT
                    ' 145. Rates 4 and 5, 12.5 and 14.5, and 0 fill the bucket columns; any other
                    ' rate counts only in the totals. UNION ALL takes column names from the first
                    ' SELECT, so both halves must keep the same 33 columns in the same order.
                    SQLCONN.ExecuteQry(" Create view QryVATPURUTRA1 as SELECT MMH.MMH_Dist_Bill_DT as INV_DATE,(case  WHEN MMh.MMH_PAID_FLAG ='C' THEN 'C' ELSE mmh.mmh_paid_flag END) as status," & _
                                       "(CASE WHEN MDM.MDM_Dist_name IS NULL THEN '' ELSE MDM.MDM_Dist_name END) AS DIST_NAME,case mdm.mdm_loc_code WHEN 1 THEN 'Local Purchase' WHEN 2 THEN 'CST Purchase' WHEN 3 THEN 'Import Purchase' ELSE 'Unregistered Purchase' END as PRHSTYPE," & _
                                       "Case WHEN MDM.MDM_Vat_Tin ='' THEN '.' ELSE MDM.MDM_Vat_Tin END as VAT_TIN,  CAST(MMH.mmh_dist_bill_no as varchar(20)) as INV_NO," & _
                                       "SUM(case WHEN VKAP.MMD_PUR_AMOUNT is null THEN 0 ELSE (VKAP.MMD_PUR_AMOUNT+VKAP.TAXAMT+VKAP.suramt) END) as PUR_AMT," & _
                                       "SUM(case WHEN VKAP.TAXPERC=4  or VKAP.TAXPERC=5 THEN VKAP.MMD_PUR_AMOUNT ELSE 0 END) as PUR_4_AMT," & _
                                       "SUM(case WHEN VKAP.TAXPERC=12.50  or VKAP.TAXPERC=14.50 THEN VKAP.MMD_PUR_AMOUNT ELSE 0 END) as PUR_12_AMT," & _
                                       "SUM(case WHEN VKAP.TAXPERC=0.00 THEN VKAP.MMD_PUR_AMOUNT ELSE 0 END) as PUR_0_AMT,  " & _
                                       "SUM(case WHEN VKAP.TAXAMT is null THEN 0 ELSE VKAP.TAXAMT END) as PUR_TAX_AMT,'P' as TAG," & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=4 or VKAP.TAXPERC=5 THEN VKAP.TAXAMT ELSE 0 END) AS PUR_4_TAXAMT," & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=12.50 or VKAP.TAXPERC=14.50  THEN VKAP.TAXAMT ELSE 0 END) AS PUR_12_TAXAMT," & _
                                       "MMH.mmh_mrc_dt as PUR_DATE,Case WHEN MDM.MDM_DIST_TNGST_NO ='' THEN '.' ELSE MDM.MDM_DIST_TNGST_NO END as GRN_NO,MMH.MMH_COMPID As CompId," & _
                                       "MMH.MMH_MRC_TYPE AS PrhsTag,MMD_COMMODITY_CODE AS COMMCODE,'.' AS COMMNAME,  " & _
                                       "SUM(VKAP.MMD_RECD_QTY) AS QTY,SUM(case WHEN VKAP.suramt is null THEN 0 ELSE VKAP.suramt END) as PUR_SUR_AMT," & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=4 or VKAP.TAXPERC=5 THEN VKAP.suramt ELSE 0 END) AS PUR_4_SURAMT," & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=12.50  or  VKAP.TAXPERC=14.5 THEN VKAP.suramt ELSE 0 END) AS PUR_12_SURAMT," & _
                                       "MDM_STATE AS STATE,CASE WHEN MDM_LOC_CODE =1 THEN 'NO FORM' ELSE CASE WHEN MDM_LOC_CODE=2 AND MDM_CFORM_CONFIG=1 THEN 'CST-Form C' ELSE 'NO FORM' END END FORMTYPE,  " & _
                                       "MDM_DIST_ADDR1 DIST_ADDR,'PUR' TAXON,[Rounded Off] Rounded,SUM(VKAP.CESS) CESS,mmh_mrc_no as PR_PUR_NO,mmh_mrc_dt as PR_PUR_DATE,VKAP.TAXPERC as PUR_TAXPERC " & _
                                       "FROM med_mrc_hdr as MMH INNER JOIN med_distributor_mast as MDM ON MMH.mmh_dist_code=MDM.MDM_Dist_Code LEFT JOIN V_qry_VAT_Kerala_AP as VKAP ON MMH.MMH_NO=VKAP.MMDD_MRC_NO LEFT JOIN VMrcHdrHdrVat ON mmdh_mrc_no = MMH.MMH_NO " & _
                                       "WHERE MMh.MMH_PAID_FLAG<>'C' AND MMh.mmh_InvType=1 AND mdm.mdm_cform_config<>3  AND VKAP.MMD_PUR_AMOUNT > 0 " & _
                                       "GROUP BY MMH.MMH_Dist_Bill_DT,MMh.MMH_PAID_FLAG,MDM.MDM_Dist_name,mdm.mdm_loc_code,MDM.MDM_Vat_Tin,CAST(MMH.mmh_dist_bill_no as varchar(20)),MMH.mmh_mrc_dt,MDM.MDM_DIST_TNGST_NO,MMH.MMH_COMPID,MMH.MMH_MRC_TYPE,MMD_COMMODITY_CODE,MDM_LOC_CODE,MDM_CFORM_CONFIG,VKAP.TAXPERC,MDM_DIST_ADDR1,[Rounded Off],mmh_mrc_no,MDM_STATE " & _
                                       "UNION ALL " & _
                                       "SELECT MPRH_PR_dt as INV_DATE,mprh_tag as status,(CASE WHEN MDM.MDM_Dist_name ='' THEN '.' ELSE MDM.MDM_Dist_name END) AS DIST_NAME,  " & _
                                       "case mdm.mdm_loc_code WHEN 1  THEN 'Local Purchase' WHEN 2 THEN 'CST Purchase' WHEN 3 THEN 'Import Purchase' ELSE 'Unregistered Purchase' END as PRHSTYPE," & _
                                       "(CASE WHEN MDM.MDM_Vat_Tin IS NULL THEN '' ELSE MDM.MDM_Vat_Tin END) AS VAT_TIN,CAST(MPRH_PR_No as varchar(20)) AS INV_NO," & _
                                       "SUM(mprd_amt_beforevat+VPurRetDedDtlVat.Tax+VPurRetDedDtlVat.[adnl.tax]) as PUR_AMT," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 4 or VPurRetDedHdrVat.Tax = 5 THEN MPRD_PR_AMOUNT ELSE 0 END) AS PUR_4_AMT," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 12.5  or VPurRetDedHdrVat.Tax = 14.5 THEN MPRD_PR_AMOUNT ELSE 0 END) AS PUR_12_AMT," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 0 THEN MPRD_PR_AMOUNT ELSE 0 END) AS PUR_0_AMT,SUM(VPurRetDedDtlVat.Tax) AS PUR_TAX_AMT,'PR' AS TAG," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 4 or VPurRetDedHdrVat.Tax = 5 THEN VPurRetDedDtlVat.Tax ELSE 0 END) AS PUR_4_TAXAMT," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 12.5  or VPurRetDedHdrVat.Tax = 14.5 THEN VPurRetDedDtlVat.Tax  ELSE 0 END) AS PUR_12_TAXAMT," & _
                                       "MPRH_PR_dt as PUR_DATE,(CASE WHEN MDM.MDM_DIST_TNGST_NO = '' THEN '.' ELSE MDM.MDM_DIST_TNGST_NO END) AS GRN_NO,MPRH_compid AS COMPID,'-',MPRD_COMMODITY_CODE AS COMMCODE,'.' AS COMMNAME," & _
                                       "SUM(MPRD_ITEM_QTY) As ReturnQty,SUM(case WHEN VPurRetDedHdrVat.Tax is null THEN 0 ELSE VPurRetDedDtlVat.[adnl.tax] END) as PUR_SUR_AMT," & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 4  or VPurRetDedHdrVat.Tax = 5 THEN VPurRetDedDtlVat.[adnl.tax] ELSE 0 END) AS PUR_4_SURAMT,  " & _
                                       "SUM(CASE WHEN VPurRetDedHdrVat.Tax = 12.5 or VPurRetDedHdrVat.Tax = 14.5 THEN VPurRetDedDtlVat.[adnl.tax] ELSE 0 END) AS PUR_12_SURAMT," & _
                                       "MDM_STATE AS STATE,CASE WHEN MDM_LOC_CODE =1 THEN 'NO FORM' ELSE CASE WHEN MDM_LOC_CODE=2 AND MDM_CFORM_CONFIG=1 THEN 'CST-Form C' ELSE 'NO FORM' END END FORMTYPE," & _
                                       "MDM_DIST_ADDR1 DIST_ADDR,'PUR' TAXON,0,SUM(VPurRetDedDtlVat.CESS),mprd_mrc_no,mmh_mrc_dt,VPurRetDedHdrVat.Tax as PUR_TAXPERC " & _
                                       "FROM (MED_PR_HDR INNER JOIN MED_PR_DTL ON MPRH_NO=MPRD_NO  LEFT JOIN med_distributor_mast as MDM ON MPRH_DIST_CODE=MDM.MDM_Dist_Code) " & _
                                       "LEFT JOIN VPurRetDedHdrVat AS VPurRetDedHdrVat ON mprh_no=VPurRetDedHdrVat.mprdD_pr_NO AND mprd_ITEM_CODE=VPurRetDedHdrVat.mprdD_ITEM_CODE AND mprd_slno=VPurRetDedHdrVat.mprdd_pr_SL_NO " & _
                                       "LEFT JOIN VPurRetDedDtlVat AS VPurRetDedDtlVat ON mprh_no=VPurRetDedDtlVat.mprdD_pr_NO AND mprd_ITEM_CODE=VPurRetDedDtlVat.mprdd_ITEM_CODE AND mprd_slno=VPurRetDedDtlVat.mprdd_pr_SL_NO  " & _
                                       "LEFT JOIN med_mrc_hdr ON mprd_mrc_no = mmh_no WHERE MPRH_INV_TYPE = 1 AND mdm.mdm_cform_config<>3 AND MPRH_tag <> 'C' AND mprh_pr_amt > 0 " & _
                                       "GROUP BY MPRH_PR_dt,mprh_tag,MPRD_ADJ_dt,MDM.MDM_Dist_name,mdm.mdm_loc_code,MDM.MDM_Vat_Tin,CAST(MPRH_PR_NO as varchar(20)),MDM.MDM_DIST_TNGST_NO,MPRH_COMPID,MPRD_COMMODITY_CODE,MDM_STATE,MDM_LOC_CODE,MDM_STATE,MDM_DIST_ADDR1,MDM_CFORM_CONFIG,VPurRetDedHdrVat.Tax,mprd_mrc_no,mmh_mrc_dt", True, Nothing, 30000)

                Else

                    ' The purchase-only form has the same columns as the first SELECT above. It
                    ' differs in a few ways: STATE is 'LOCAL' for location 1 and otherwise the
                    ' third address line, Rounded is fixed at 0, and the cform_config filter and
                    ' the header deduction join are absent.
                    SQLCONN.ExecuteQry(" Create view  QryVATPURUTRA1 as select MMH.MMH_Dist_Bill_DT as INV_DATE ," & _
                                       "(case when MMh.MMH_PAID_FLAG ='C' then 'C' else mmh.mmh_paid_flag end) as status,(CASE WHEN MDM.MDM_Dist_name IS NULL THEN '' ELSE  MDM.MDM_Dist_name END) AS DIST_NAME ," & _
                                       "case mdm.mdm_loc_code when 1 then 'Local Purchase' when 2 then 'CST Purchase' when 3 then 'Import Purchase' else 'Unregistered Purchase' end as PRHSTYPE, " & _
                                       "Case When MDM.MDM_Vat_Tin ='' then '.' else MDM.MDM_Vat_Tin end as VAT_TIN,cast(MMH.mmh_dist_bill_no as varchar(20)) as INV_NO,  " & _
                                       "sum(case when VKAP.MMD_PUR_AMOUNT is null then 0 else (VKAP.MMD_PUR_AMOUNT+VKAP.TAXAMT+VKAP.suramt) end) as PUR_AMT, " & _
                                       "sum(case when VKAP.TAXPERC=4 or VKAP.TAXPERC=5 then VKAP.MMD_PUR_AMOUNT else 0  end) as PUR_4_AMT,  " & _
                                       "sum(case when VKAP.TAXPERC=12.50  or VKAP.TAXPERC=14.50 then VKAP.MMD_PUR_AMOUNT else 0 end)  as PUR_12_AMT," & _
                                       "sum(case when VKAP.TAXPERC=0.00  then VKAP.MMD_PUR_AMOUNT else 0 end) as PUR_0_AMT, " & _
                                       "sum(case when VKAP.TAXAMT is null then 0 else VKAP.TAXAMT end) as PUR_TAX_AMT ,'P' as TAG,  " & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=4 or VKAP.TAXPERC=5 THEN VKAP.TAXAMT ELSE 0 END) AS PUR_4_TAXAMT,  " & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=12.50 or VKAP.TAXPERC=14.50 THEN VKAP.TAXAMT ELSE 0 END) AS PUR_12_TAXAMT, " & _
                                       "MMH.mmh_mrc_dt as PUR_DATE,Case when MDM.MDM_DIST_TNGST_NO ='' then '.' else MDM.MDM_DIST_TNGST_NO end as GRN_NO,MMH.MMH_COMPID As CompId,  " & _
                                       "MMH.MMH_MRC_TYPE AS PrhsTag,VKAP.MMD_COMMODITY_CODE AS COMMCODE,'.' AS COMMNAME,SUM(VKAP.MMD_RECD_QTY) AS QTY , " & _
                                       "sum(case when VKAP.suramt is null then 0 else VKAP.suramt end) as PUR_SUR_AMT , " & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=4 or VKAP.TAXPERC=5 THEN VKAP.suramt ELSE 0 END) AS PUR_4_SURAMT ,  " & _
                                       "SUM(CASE WHEN VKAP.TAXPERC=12.50 or  VKAP.TAXPERC=14.5 THEN VKAP.suramt ELSE 0 END) AS PUR_12_SURAMT , " & _
                                       "CASE WHEN  MDM_LOC_CODE =1 THEN  'LOCAL' ELSE MDM_DIST_ADDR3 END AS STATE, " & _
                                       "CASE WHEN  MDM_LOC_CODE =1 THEN  'NO FORM' ELSE CASE WHEN MDM_LOC_CODE=2 AND MDM_CFORM_CONFIG=1 THEN 'CST-Form C' ELSE 'NO FORM' END END  FORMTYPE,  " & _
                                       "MDM_DIST_ADDR1 DIST_ADDR,'PUR' TAXON,0 Rounded,sum(VKAP.CESS) CESS,mmh_mrc_no as PR_PUR_NO,mmh_mrc_dt as PR_PUR_DATE,VKAP.TAXPERC as PUR_TAXPERC  " & _
                                       "from med_mrc_hdr as MMH inner join med_distributor_mast as MDM on MMH.mmh_dist_code=MDM.MDM_Dist_Code " & _
                                       "left join V_qry_VAT_Kerala_AP as VKAP on MMH.MMH_NO=VKAP.MMDD_MRC_NO   " & _
                                       "where MMh.MMH_PAID_FLAG<>'C' and MMh.mmh_InvType=1 and VKAP.MMD_PUR_AMOUNT > 0 " & _
                                       "group by MMH.MMH_Dist_Bill_DT,MMh.MMH_PAID_FLAG,MDM.MDM_Dist_name,mdm.mdm_loc_code,MDM.MDM_Vat_Tin,cast(MMH.mmh_dist_bill_no as varchar(20)) ," & _
                                       "MMH.mmh_mrc_dt,MDM.MDM_DIST_TNGST_NO,MMH.MMH_COMPID,  MMH.MMH_MRC_TYPE , VKAP.MMD_COMMODITY_CODE,  " & _
                                       "MDM_LOC_CODE, MDM_DIST_ADDR3, MDM_CFORM_CONFIG, MDM_DIST_ADDR1, mmh_mrc_no, VKAP.TAXPERC", True, Nothing, 30000)

                End If

            End If

            ' A return line without deduction rows has no rate in the view; it counts as rate 0.
            sSelectQry = " Distinct isnull(PTaxPerc,0) PTaxPerc"

            ' Return totals are gathered only when iHideReturn is 0. Otherwise dRPercrorg stays
            ' unallocated, and the insert loop below is skipped under the same test.
            If iHideReturn = 0 Then
                'To check to Include Medical Items
                If iIncludeMedicalItems = 1 Then
                    ' iPurRetAdjDate picks the date that is filtered: 0 uses the return date
                    ' PRDate, and any other value uses the adjustment date PRAdjdt.
                    If iPurRetAdjDate = 0 Then
                        ' Lists each distinct return rate in the range. This list is not narrowed
                        ' by company, so a rate found only for another company yields a row of
                        ' zeros in the per-rate totals.
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseRetDtl WHERE " & sTagStr & _
                        " PRdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND PRdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    Else
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseRetDtl WHERE " & sTagStr & _
                        " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    End If

                ElseIf iIncludeMedicalItems = 0 Then
                    ' Only 1 and 0 build a query here. Any other value of iIncludeMedicalItems
                    ' leaves sQry as it was.
                    If iPurRetAdjDate = 0 Then
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseRetDtl WHERE" & _
                        " PRdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND PRdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND & sTagStr
                    Else
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseRetDtl WHERE" & _
                        " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND & sTagStr
                    End If
                End If
                ' One row per distinct rate; each row drives one iteration of the loop below.
                dtMain = SQLCONN.GetDataTable(sQry, Nothing)

                ' Sized one row larger than needed, so rows 0 to Count-1 are filled. The insert
                ' loop stops at UBound-1, so the spare last row is never written out.
                ReDim dRPercrorg(dtMain.Rows.Count, 8)

                ' For each rate, fetch that rate's totals split by PurcType, then fold them into
                ' the return total and into the rate's array row.
                For iind = 0 To dtMain.Rows.Count - 1
                    'This needs to be cleared each time
                    dTotTaxAmt = 0 : dTotPurAmt = 0 : dTotDiscAmt = 0 : dTotSurcharge = 0
                    dNTotPurAmt = 0 : dNTotTaxAmt = 0
                    dCnPurAmt = 0 : dCnTaxAmt = 0

                    ' The four queries differ only in the date column they filter.
                    If iIncludeMedicalItems = 1 Then
                        If iPurRetAdjDate = 0 Then
                            ' TotPurAmt is the return amount net of tax and surcharge: 1050 with
                            ' tax 45 and surcharge 5 gives 1000. The rate is matched with the same
                            ' isnull as the distinct list, so lines without a rate land under 0.
                            dtData = SQLCONN.GetDataTable("select sum(PurchaseRetAmt)-" & _
                            " sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt) " & _
                            " as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                            " from qryVATPurchaseRetDtl WHERE " & _
                            " COMPID = '" & iglbCompCode & "' and " & sTagStr & _
                            " PRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and PRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND isnull(PTaxPerc,0) = " & dtMain.Rows(iind).Item("PTaxPerc") & " Group By PurcType", Nothing)
                        Else
                            dtData = SQLCONN.GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as " & _
                            "TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                            " from qryVATPurchaseRetDtl WHERE " & _
                            " COMPID = '" & iglbCompCode & "' and " & sTagStr & _
                            " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND isnull(PTaxPerc,0) = " & dtMain.Rows(iind).Item("PTaxPerc") & " Group By PurcType", Nothing)
                        End If
                    ElseIf iPurRetAdjDate = 0 Then
                        ' Reached whenever iIncludeMedicalItems is not 1. It is the return-date
                        ' query for that case.
                        dtData = SQLCONN.GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, " & _
                                "sum(Surcharge) as TotSurchargeAmt,PurcType" & _
                                " from qryVATPurchaseRetDtl WHERE " & _
                                " COMPID = '" & iglbCompCode & "' and " & _
                                " PRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                                sDateSpliter & " and PRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                                sDateSpliter & SQRYCOND & "  AND isnull(PTaxPerc,0) = " & dtMain.Rows(iind).Item("PTaxPerc") & " Group By PurcType", Nothing)

                    Else
                        ' The adjustment-date version of the query above.
                        dtData = SQLCONN.GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, " & _
                                "sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseRetDtl WHERE " & _
                                " COMPID = '" & iglbCompCode & "' and " & _
                                " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                                sDateSpliter & " and PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                                sDateSpliter & SQRYCOND & " AND " & _
                                " isnull(PTaxPerc,0) = " & dtMain.Rows(iind).Item("PTaxPerc") & " Group By PurcType", Nothing)
                    End If

                    ' Each row is one PurcType within the current rate; all types add to the
                    ' totals, and CST and URD are tallied again on the side.
                    For iCount = 0 To dtData.Rows.Count - 1
                        ' SQL SUM returns NULL when every value in the group is NULL, as when none
                        ' of a group's lines have deduction rows. Such a group is skipped, so it
                        ' adds nothing to any total.
                        If IsDBNull(dtData.Rows(iCount).Item("TotPurAmt")) = False And IsDBNull(dtData.Rows(iCount).Item("TotPTaxamt")) = False _
                        And IsDBNull(dtData.Rows(iCount).Item("TotDiscAmt")) = False Then
                            dTotTaxAmt = dTotTaxAmt + dtData.Rows(iCount).Item("TotPTaxAmt")
                            dTotPurAmt = dTotPurAmt + dtData.Rows(iCount).Item("TotPurAmt")
                            dTotDiscAmt = dTotDiscAmt + dtData.Rows(iCount).Item("TotDiscAmt")
                            dTotSurcharge = dTotSurcharge + dtData.Rows(iCount).Item("TotSurchargeAmt")
                            ' The names compared here must match the CASE labels in
                            ' QryVATPurchaseRetDtl. A NULL PurcType becomes an empty string and
                            ' matches neither name.
                            If UCase(dtData.Rows(iCount).Item("PurcType").ToString) = "CST PURCHASE" Then
                                dNTotPurAmt = dNTotPurAmt + dtData.Rows(iCount).Item("TotPurAmt")
                                dNTotTaxAmt = dNTotTaxAmt + dtData.Rows(iCount).Item("TotPTaxAmt")
                            End If

                            ' URD PURCHASE comes from distributor location code 4 in the return
                            ' view.
                            If UCase(dtData.Rows(iCount).Item("PurcType").ToString) = "URD PURCHASE" Then
                                dCnPurAmt = dCnPurAmt + dtData.Rows(iCount).Item("TotPurAmt")
                                dCnTaxAmt = dCnTaxAmt + dtData.Rows(iCount).Item("TotPTaxAmt")
                            End If
                        End If
                    Next

                    ' CST and URD tax stay in dTotTaxAmt but are taken back out of the return tax.
                    ' For example, local tax 50, CST tax 10 and surcharge 2 at one rate add 52.
                    dReturnTax = dReturnTax + dTotTaxAmt + dTotSurcharge - dNTotTaxAmt - dCnTaxAmt

                    ' The array row keeps the CST and URD shares separate, so tblTotPurRet and
                    ' vat_values can report them apart from the full totals.
                    dRPercrorg(iTaxPerc, 0) = dtMain.Rows(iind).Item("PTaxPerc")
                    dRPercrorg(iTaxPerc, 1) = dTotTaxAmt
                    dRPercrorg(iTaxPerc, 2) = dTotPurAmt
                    dRPercrorg(iTaxPerc, 3) = dTotDiscAmt
                    dRPercrorg(iTaxPerc, 4) = dTotSurcharge
                    dRPercrorg(iTaxPerc, 5) = dNTotPurAmt
                    dRPercrorg(iTaxPerc, 6) = dNTotTaxAmt
                    dRPercrorg(iTaxPerc, 7) = dCnPurAmt
                    dRPercrorg(iTaxPerc, 8) = dCnTaxAmt
                    ' The next rate goes in the next row; since iTaxPerc began at 0, it always
                    ' equals iind + 1 here.
                    iTaxPerc = iTaxPerc + 1
                Next
            End If

            ' Releases the rate list so dtMain can be reused for the cancelled-bill rates.
            dtMain = Nothing

            ' Cancelled bills come from the purchase detail view, which exposes the rate as
            ' PrhsTaxPerc without an isnull default.
            sSelectQry = " Distinct PrhsTaxPerc"

            'Cancelled Bills
            If iHideCancel = 0 Then

                ' grnOrInvDate is class-level state. It names the date column used for cancelled
                ' bills: BILLDATE when the inventory-date setting is 1, and PDATE otherwise.
                If isBasedOnInvDateEnabled = 1 Then
                    grnOrInvDate = "BILLDATE"
                Else
                    grnOrInvDate = "PDATE"
                End If

                'To check to Include Medical Items
                If iIncludeMedicalItems = 1 Then
                    ' When iPurRepGenOn is not 0, BILLDATE is used whatever grnOrInvDate holds.
                    If iPurRepGenOn = 0 Then
                        ' STATUS = 'C' keeps only cancelled bills; unlike the return rate list,
                        ' this list is filtered by company.
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseDtl WHERE " & _
                         " COMPID = '" & iglbCompCode & "' and " & _
                         sTagStr & sInnerQry & " STATUS = 'C' AND " & _
                        grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    Else
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseDtl WHERE " & _
                         " COMPID = '" & iglbCompCode & "' and " & _
                         sTagStr & sInnerQry & " STATUS = 'C' AND " & _
                        "BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    End If
                ElseIf iIncludeMedicalItems = 0 Then
                    If iPurRepGenOn = 0 Then
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseDtl WHERE " & _
                         " COMPID = '" & iglbCompCode & "' and " & _
                         sInnerQry & " STATUS = 'C' AND " & _
                        grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    Else
                        sQry = "Select" & sSelectQry & " From qryVATPurchaseDtl WHERE " & _
                        " COMPID = '" & iglbCompCode & "' and " & _
                        sInnerQry & " STATUS = 'C' AND " & _
                        "BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                        sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                        sDateSpliter & SQRYCOND
                    End If
                End If
                ' Cleared so the class-level value is not left behind after the rate list is
                ' built. It is set again at the top of each iteration.
                grnOrInvDate = ""
                dtMain = SQLCONN.GetDataTable(sQry, Nothing)
                ' Same sizing rule as dRPercrorg: one spare row that the insert loop never reads.
                ReDim dRPercCancnOrg(dtMain.Rows.Count, 8)
                ' Restarted so the cancelled rates fill their array from row 0.
                iTaxPerc = 0
                iTaxPerc14 = 0

                ' Same per-rate pattern as the return loop, applied to cancelled bills.
                For iind = 0 To dtMain.Rows.Count - 1
                    'This needs to be cleared each time
                    dSumCanTaxAmt = 0 : dSumCanPurAmt = 0 : dSumCanDisc = 0 : dTotSurcharge = 0
                    dNTotPurAmt = 0 : dNTotTaxAmt = 0
                    dCnPurAmt = 0 : dCnTaxAmt = 0

                    ' Set again for every rate, because the previous iteration cleared it.
                    If isBasedOnInvDateEnabled = 1 Then
                        grnOrInvDate = "BILLDATE"
                    Else
                        grnOrInvDate = "PDATE"
                    End If

                    If iIncludeMedicalItems = 1 Then
                        If iPurRepGenOn = 0 Then
                            ' Unlike returns, the tax here is the purchase tax plus FQtyTaxAmt.
                            ' The net amount still subtracts only PrhsTaxAmt and the surcharge.
                            dtData = SQLCONN.GetDataTable("select " & _
                            "sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt," & _
                            " (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt," & _
                            " sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType" & _
                            " from qryVATPurchaseDtl WHERE " & _
                             " COMPID = '" & iglbCompCode & "' and " & _
                            sTagStr & sInnerQry & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtMain.Rows(iind).Item("PrhsTaxPerc") & " Group By PurcType", Nothing)
                        Else
                            ' The BILLDATE version, used when iPurRepGenOn is not 0.
                            dtData = SQLCONN.GetDataTable("select " & _
                            "sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt," & _
                            " (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt," & _
                            " sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType" & _
                            " from qryVATPurchaseDtl WHERE " & _
                             " COMPID = '" & iglbCompCode & "' and " & _
                            sTagStr & sInnerQry & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtMain.Rows(iind).Item("PrhsTaxPerc") & " Group By PurcType", Nothing)
                        End If
                    Else
                        ' Without medical items, sTagStr is left out and only sInnerQry is added
                        ' to the filter.
                        If iPurRepGenOn = 0 Then
                            dtData = SQLCONN.GetDataTable("select " & _
                            "sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt," & _
                            " (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt," & _
                            " sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType" & _
                            " from qryVATPurchaseDtl WHERE " & _
                             " COMPID = '" & iglbCompCode & "' and " & _
                            sInnerQry & " " & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and " & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND STATUS = 'C' " & _
                            " AND PrhsTaxPerc = " & dtMain.Rows(iind).Item("PrhsTaxPerc") & " Group By PurcType", Nothing)
                        Else
                            dtData = SQLCONN.GetDataTable("select " & _
                            "sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt," & _
                            " (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt," & _
                            " sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType" & _
                            " from qryVATPurchaseDtl WHERE " & _
                             " COMPID = '" & iglbCompCode & "' and " & _
                            sInnerQry & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                            sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                            sDateSpliter & SQRYCOND & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtMain.Rows(iind).Item("PrhsTaxPerc") & " Group By PurcType", Nothing)
                        End If
                    End If
                    'reset of grnOrInvDate so that it is not carried over into the next loop
                    grnOrInvDate = ""

                    ' Each row is one PurcType within the current cancelled rate; groups with a
                    ' NULL sum are skipped as in the return loop.
                    For iNewCount = 0 To dtData.Rows.Count - 1
                        If IsDBNull(dtData.Rows(iNewCount).Item("TotPurAmt")) = False And IsDBNull(dtData.Rows(iNewCount).Item("TotPTaxamt")) = False _
                        And IsDBNull(dtData.Rows(iNewCount).Item("TotDiscAmt")) = False Then
                            dSumCanTaxAmt = dSumCanTaxAmt + dtData.Rows(iNewCount).Item("TotPTaxAmt")
                            dSumCanPurAmt = dSumCanPurAmt + dtData.Rows(iNewCount).Item("TotPurAmt")
                            dSumCanDisc = dSumCanDisc + dtData.Rows(iNewCount).Item("TotDiscAmt")
                            dTotSurcharge = dTotSurcharge + dtData.Rows(iNewCount).Item("TotSurchargeAmt")
                            ' This comparison applies UCase to the field directly instead of to
                            ' its ToString, as the return loop does.
                            If UCase(dtData.Rows(iNewCount).Item("PurcType")) = "CST PURCHASE" Then
                                dNTotPurAmt = dNTotPurAmt + dtData.Rows(iNewCount).Item("TotPurAmt")
                                dNTotTaxAmt = dNTotTaxAmt + dtData.Rows(iNewCount).Item("TotPTaxAmt")
                            End If

                            If UCase(dtData.Rows(iNewCount).Item("PurcType")) = "URD PURCHASE" Then
                                dCnPurAmt = dCnPurAmt + dtData.Rows(iNewCount).Item("TotPurAmt")
                                dCnTaxAmt = dCnTaxAmt + dtData.Rows(iNewCount).Item("TotPTaxAmt")
                            End If
                        End If
                    Next
                    ' Cancelled-bill tax adds to the same dReturnTax as returns, using the same
                    ' rule: tax plus surcharge minus CST and URD tax.
                    dReturnTax = dReturnTax + dSumCanTaxAmt + dTotSurcharge - dNTotTaxAmt - dCnTaxAmt

                    ' Stored in the same nine-column layout as dRPercrorg, so both arrays can be
                    ' inserted into tblTotPurRet by the same column mapping.
                    dRPercCancnOrg(iTaxPerc, 0) = dtMain.Rows(iind).Item("PrhsTaxPerc")
                    dRPercCancnOrg(iTaxPerc, 1) = dSumCanTaxAmt
                    dRPercCancnOrg(iTaxPerc, 2) = dSumCanPurAmt
                    dRPercCancnOrg(iTaxPerc, 3) = dSumCanDisc
                    dRPercCancnOrg(iTaxPerc, 4) = dTotSurcharge
                    dRPercCancnOrg(iTaxPerc, 5) = dNTotPurAmt
                    dRPercCancnOrg(iTaxPerc, 6) = dNTotTaxAmt
                    dRPercCancnOrg(iTaxPerc, 7) = dCnPurAmt
                    dRPercCancnOrg(iTaxPerc, 8) = dCnTaxAmt
                    iTaxPerc = iTaxPerc + 1
                Next
            End If

            ' This is the value returned. Steps that fail after this point do not change it.
            dTotRetTax = dReturnTax

            ' Every scratch column is float, so the rates and amounts keep their fractions.
            dataTypeVal = "float"

            'Replacing Tables
            SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'tblTotPurRet' AND xtype='U') " & vbTab & _
                "DROP TABLE tblTotPurRet", True, Nothing, 30000)

            ' tblTotPurRet is dropped and recreated on each call; it lets rates found in both
            ' returns and cancelled bills be summed together by SQL.
            SQLCONN.ExecuteQry("Create table tblTotPurRet (TaxPerc " & dataTypeVal & ", TaxAmt " & dataTypeVal & " , " & _
                "PurRetAmt  " & dataTypeVal & ", DiscAmt " & dataTypeVal & ", " & _
                "SurchargeAmt " & dataTypeVal & ", " & _
                "CSTTaxAmt " & dataTypeVal & " , " & _
                "CSTPurRetAmt  " & dataTypeVal & ", " & _
                "WOTaxAmt " & dataTypeVal & " , " & _
                "WOPurRetAmt  " & dataTypeVal & ")", True, Nothing, 30000)

            ' Skipped together with the return loop, since dRPercrorg is allocated only when
            ' iHideReturn is 0.
            If iHideReturn = 0 Then
                ' UBound of a two-dimensional array gives the upper bound of the first dimension,
                ' Count. Stopping at UBound-1 writes exactly the Count filled rows.
                For iind = 0 To UBound(dRPercrorg) - 1
                    ' Slots 6 and 5 go to CSTTaxAmt and CSTPurRetAmt, and slots 8 and 7 go to
                    ' WOTaxAmt and WOPurRetAmt, so each scratch column gets the figure its name
                    ' states.
                    SQLCONN.ExecuteQry("Insert into tblTotPurRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt,SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt) " & _
                                "values (" & dRPercrorg(iind, 0) & "," & dRPercrorg(iind, 1) & _
                                "," & dRPercrorg(iind, 2) & _
                                "," & dRPercrorg(iind, 3) & _
                                "," & dRPercrorg(iind, 4) & _
                                "," & dRPercrorg(iind, 6) & _
                                "," & dRPercrorg(iind, 5) & _
                                "," & dRPercrorg(iind, 8) & _
                                "," & dRPercrorg(iind, 7) & ")", True, Nothing, 30000)
                Next
            End If

            ' Inserts the cancelled-bill rows under the same mapping, after the return rows.
            If iHideCancel = 0 Then
                For iind = 0 To UBound(dRPercCancnOrg) - 1
                    SQLCONN.ExecuteQry("Insert into tblTotPurRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt,SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt) " & _
                                "values (" & dRPercCancnOrg(iind, 0) & "," & dRPercCancnOrg(iind, 1) & _
                                "," & dRPercCancnOrg(iind, 2) & _
                                "," & dRPercCancnOrg(iind, 3) & _
                                "," & dRPercCancnOrg(iind, 4) & _
                                "," & dRPercCancnOrg(iind, 6) & _
                                "," & dRPercCancnOrg(iind, 5) & _
                                "," & dRPercCancnOrg(iind, 8) & _
                                "," & dRPercCancnOrg(iind, 7) & ")", True, Nothing, 30000)
                Next
            End If

            ' Grouping by TaxPerc merges equal rates: a return at 5 with tax 20 and a cancelled
            ' bill at 5 with tax 30 become one row with tax 50.
            dtTemp = SQLCONN.GetDataTable("Select TaxPerc , sum(TaxAmt) As TotTaxForPerc , " & _
                                          "sum(PurRetAmt) as TotRetAmtForPerc, sum(DiscAmt) as TotDiscAmtForPerc, " & _
                                          "sum(SurchargeAmt) as TotSurchargeForPerc, sum(CSTTaxAmt) As TotCSTTaxForPerc , " & _
                                          "sum(CSTPurRetAmt) as TotCSTRetAmtForPerc, sum(WOTaxAmt) As TotWOTaxForPerc , " & _
                                          "sum(WOPurRetAmt) as TotWORetAmtForPerc from tblTotPurRet group by TaxPerc", Nothing)

            ' One row per merged rate plus one spare row that is never written out.
            ReDim dRPerc(dtTemp.Rows.Count, 8)

            'Transferring to the Orginal Array
            iind = 0
            ' Copies each merged rate into dRPerc. From here on, slot 5 is CST amount, 6 is CST
            ' tax, 7 is URD tax and 8 is URD amount.
            For iind = 0 To dtTemp.Rows.Count - 1
                dRPerc(iind, 0) = dtTemp.Rows(iind).Item("TaxPerc")
                dRPerc(iind, 1) = dtTemp.Rows(iind).Item("TotTaxForPerc")
                dRPerc(iind, 2) = dtTemp.Rows(iind).Item("TotRetAmtForPerc")
                dRPerc(iind, 3) = dtTemp.Rows(iind).Item("TotDiscAmtForPerc")
                dRPerc(iind, 4) = dtTemp.Rows(iind).Item("TotSurchargeForPerc")
                ' Reading the columns by name keeps the slots correct whatever order the SELECT
                ' lists them in.
                dRPerc(iind, 5) = dtTemp.Rows(iind).Item("TotCSTRetAmtForPerc")
                dRPerc(iind, 6) = dtTemp.Rows(iind).Item("TotCSTTaxForPerc")
                dRPerc(iind, 7) = dtTemp.Rows(iind).Item("TotWOTaxForPerc")
                dRPerc(iind, 8) = dtTemp.Rows(iind).Item("TotWORetAmtForPerc")
            Next

            ' The scratch table is needed only for the grouping, so it is dropped once dRPerc is
            ' filled.
            SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'tblTotPurRet' AND xtype='U') " & vbTab & _
                "DROP table tblTotPurRet", True, Nothing, 30000)

            'Insert the returnTax value to the database
            For iind = 0 To UBound(dRPerc) - 1
                ' Appends one vat_values row per merged rate under strTag, with the URD amount
                ' from slot 8 and the URD tax from slot 7. Nothing here removes rows stored
                ' earlier under the same tag.
                SQLCONN.ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, " & _
                                "vv_taxamt, vv_tag, VV_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) values (" & _
                                dRPerc(iind, 0) & "," & _
                                dRPerc(iind, 2) & "," & _
                                dRPerc(iind, 1) & _
                                ",'" & strTag & "'" & "," & _
                                dRPerc(iind, 3) & "," & _
                                dRPerc(iind, 5) & "," & _
                                dRPerc(iind, 6) & "," & _
                                dRPerc(iind, 8) & "," & _
                                dRPerc(iind, 7) & "," & _
                                dRPerc(iind, 4) & ")", True, Nothing, 30000)
            Next

        Catch ex As Exception
            ' Only the message is logged. No further view, table or vat_values step runs after the
            ' failing one.
            ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "GetPrhsReturnTax", False, "")
        End Try

        ' Return tax plus cancelled-bill tax over every rate, or 0 if the copy above was never
        ' reached.
        Return dTotRetTax

    End Function
#End Region

End Class
