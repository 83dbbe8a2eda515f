' Builds one of six monthly tax e-filing XML annexures (local purchases, local sales, purchase
' returns, sales returns, CST purchases, CST sales) for a date range and the current company. The
' file goes to a dated folder under sDefPath. The function picks the output file name from the
' requested report type and deletes any earlier copy. For local sales it first runs a validation
' query that ends the whole application if bills have a net amount under 1 or negative tax. It
' then runs one SQL query for the chosen report and writes each result row as an XML block by
' string concatenation, reading shared state such as SQLCONN, iglbCompCode, strVATTIN and the
' grnOrInvDate field.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Infragistics.Win.UltraWinGrid
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports Microsoft.Office
Partial Public Class Functions

    ''' <summary>
    ''' Has no Return, so callers get Nothing; the result is the XML file on disk. stype selects the
    ''' report by a case-insensitive match on names ending in .XLS. dtpFrom and dtpTo are inclusive
    ''' bounds on the transaction date. Exceptions anywhere below are caught at the end of the
    ''' method.
    ''' </summary>
    Function Karnatakaefile(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal stype As String)
        Dim strFileName As String
        Dim strXmlFile As String = ""
        Dim strCompIdFilter As String = ""
        Dim strSaleType As String = ""
        Dim dtspc_cond As String = ""
        Dim dtSalesI As New DataTable
        Dim dtPurInv As New DataTable
        Dim dtPurDebit As New DataTable
        Dim dtSalesCredit As New DataTable
        Dim strCSTCommQry As String = ""
        Dim dtCSTPurDetail As New DataTable
        Dim dtCSTSalesDetail As New DataTable
        Dim stryear As String = ""
        Dim strPurType As String = ""
        ' Opened only after the old file is deleted and the validation step has passed. Each
        ' report branch closes it after writing, and the Close after the branch chain covers the
        ' paths where nothing was written.
        Dim Filewritestream As StreamWriter
        Try
            If PRODUCTCODE = 1 Then

                ' Fetched only when PRODUCTCODE is 1; otherwise strVATTIN keeps whatever value it
                ' already had, and that value goes into every TinNo element. The company code is
                ' looked up with a 'C' prefix.
                strVATTIN = SQLCONN.GetValueFromTbl("SELECT GIRNO From COMPANYMAST where cmpcode = 'C" & DECompany & "'", True, Nothing, 30)

            End If

            ' Year followed by the two-digit month, e.g. month 3 gives the four year digits then
            ' "03".
            stryear = Year(dtpFrom) & Format(Month(dtpFrom), "00")

            Dim strSaleRetFilter As String
            Dim SAL_AMT As String
            ' SAL_AMT is spliced into sales SQL as a multiplier. With iHideReturn = 1, SR rows are
            ' filtered out and the multiplier is the literal 1; otherwise it is a CASE that makes
            ' SR rows negative. The local sales query also excludes SR on its own, so the sign
            ' only changes results in the CST sales query, where an SR bill of 500.00 is reported
            ' as -500.00.
            If iHideReturn = 1 Then
                strSaleRetFilter = " and QryVATSALUTRA2.TAG <> 'SR' "
                SAL_AMT = "1"
            Else
                strSaleRetFilter = ""
                SAL_AMT = "case when tag <> 'SR' then 1 else -1 end"
            End If


            ' Appended to every query, the validation check included, so each report covers only
            ' the current company.
            strCompIdFilter = " And CompId = " & iglbCompCode & " "

            ' Any stype not in this list falls through to Online_Cst_Com.xml. No branch below
            ' writes for such a type, so that file is created and closed empty.
            If UCase(stype) = "PURCHASE_XML.XLS" Then
                strXmlFile = "VAT_PUR.xml"
            ElseIf UCase(stype) = "SALES_XML.XLS" Then
                strXmlFile = "VAT_SAL.xml"
            ElseIf UCase(stype) = "PURCHASE_RETURN_XML.XLS" Then
                strXmlFile = "VAT_PR.xml"
            ElseIf UCase(stype) = "SALES_RETURN_XML.XLS" Then
                strXmlFile = "VAT_SR.xml"
            ElseIf UCase(stype) = "CST_PURCHASE_XML.XLS" Then
                strXmlFile = "CST_PUR.xml"
            ElseIf UCase(stype) = "CST_SALES_XML.XLS" Then
                strXmlFile = "CST_SAL.xml"
            Else
                strXmlFile = "Online_Cst_Com.xml"
            End If


            ' Head-office exports go to an HQ subfolder named by the range; others add the company
            ' id, so different companies exporting the same range land in separate folders. Both
            ' dates use ddMMMyyyy: day, abbreviated month name, four-digit year.
            If is_hq = True Then
                strFileName = "HQ\" & Format(dtpFrom, "ddMMMyyyy") & "_" & Format(dtpTo, "ddMMMyyyy")
            Else
                strFileName = Format(dtpFrom, "ddMMMyyyy") & "_" & Format(dtpTo, "ddMMMyyyy") & "_Compid_" & iglbCompCode
            End If

            ' The folder must already exist: the StreamWriter below throws if it doesn't, and that
            ' exception is caught and logged. The old file is deleted before validation, so a run
            ' that stops there leaves no earlier annexure in place.
            Dim SaveFile As String = sDefPath & "\" & strFileName & "\" & strXmlFile & ""
            If File.Exists(SaveFile) Then
                File.Delete(SaveFile)
            End If
            Dim dtDataExist As DataTable
            ' Validation for local sales only. The union returns bills whose summed tax is
            ' negative, plus bills with any single row whose net amount (sal_amt minus tax) is
            ' below 1, because that filter applies per row before grouping. SR rows are excluded
            ' in both parts, so the sign CASE is always 1 here.
            If UCase(stype) = "SALES_XML.XLS" Then
                dtDataExist = SQLCONN.GetDataTable("SELECT BILL_NO,BILL_DATE,SUM(ROUND(SAL_AMT,2)-ROUND(SAL_TAX_AMT,2)) * CASE WHEN TAG <> 'SR' THEN 1 ELSE -1 END BILL_AMOUNT,SUM(ROUND(SAL_TAX_AMT,2)) *CASE WHEN TAG <> 'SR' THEN 1 ELSE -1 END TAX_AMOUNT FROM QRYVATSALUTRA2" _
                     & " WHERE QRYVATSALUTRA2.BILL_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                     & "  AND QRYVATSALUTRA2.BILL_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter _
                     & strCompIdFilter & " AND QRYVATSALUTRA2.TAG <> 'C'  AND SALESTYPE = 'LOCAL SALES' AND QRYVATSALUTRA2.TAG <> 'SR'" _
                     & " GROUP BY BILL_NO,BILL_DATE,TAG HAVING (SUM(ROUND(SAL_TAX_AMT,2)) *CASE WHEN TAG <> 'SR' THEN 1 ELSE -1 END)< 0" _
                     & " union SELECT Bill_no,Bill_date,sum(round(sal_amt,2)-round(sal_tax_amt,2)) * case when tag <> 'sr' then 1 else -1 end Bill_amount,sum(round(sal_tax_amt,2)) *case when tag <> 'sr' then 1 else -1 end Tax_amount FROM QRYVATSALUTRA2" _
                     & " WHERE QRYVATSALUTRA2.BILL_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                     & "    AND QRYVATSALUTRA2.BILL_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter _
                     & strCompIdFilter & "  AND QRYVATSALUTRA2.TAG <> 'C'  AND SALESTYPE = 'LOCAL SALES' AND QRYVATSALUTRA2.TAG <> 'SR' and (sal_amt-SAL_TAX_AMT) <1" _
                     & " GROUP BY BILL_NO,BILL_DATE,TAG  ORDER BY BILL_DATE", Nothing)

                ' Any hit writes the offending bills to the log, shows the message, opens the log
                ' in Notepad, and then ends the entire process with End. No file is written and
                ' the caller never regains control.
                If dtDataExist.Rows.Count > 0 Then
                    Call writeLog(dtDataExist)
                    MsgBox("Some of the bill amount is below 1.00 & negative tax value, those bill details available in log from below path." & vbNewLine _
                           & apppath & "\Karnataka_Negative_tax.log. " & vbNewLine _
                           & "Karnataka govt. restricted those bill details for E-filing, kindly modify those bills and try to export the annexure.", MsgBoxStyle.Exclamation, "Vat Reporter")
                    Shell("notepad " & STR_MYAPP_PATH & "\Karnataka_Negative_tax.Log", AppWinStyle.NormalFocus)
                    End
                End If
            End If

            ' Creates or overwrites SaveFile, so from here on an empty result still leaves a
            ' zero-length file.
            Filewritestream = New StreamWriter(SaveFile)

            If UCase(stype) = "PURCHASE_XML.XLS" Then
                ' grnOrInvDate names the date column used for both bounds: invoice date when the
                ' setting is 1, otherwise pur_date. It is reset to empty once this branch
                ' finishes.
                If isBasedOnInvDateEnabled = 1 Then
                    grnOrInvDate = "inv_date"
                Else
                    grnOrInvDate = "pur_date"
                End If
                strPurType = " and PRHSTYPE = 'LOCAL PURCHASE' "
                ' TINs that are null or at most 10 characters become the fixed literal in the
                ' CASE; a null becomes '0', length 1. Names with no letter or digit once spaces
                ' are removed become 'LUMPSUM ' with a trailing space, and a null name stays null.
                ' Grouping is on the raw TIN, so suppliers with different short TINs stay separate
                ' rows carrying the same output TIN. Amounts are rounded to 2 places per row
                ' before summing.
                dtPurInv = SQLCONN.GetDataTable("SELECT case when len(isnull(vat_tin,0))<=10 then '29000000000' else vat_tin end vat_tin,CASE WHEN replace(dist_name,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' ELSE DIST_NAME END DIST_NAME,INV_NO,INV_DATE,SUM(round(PUR_AMT,2)-round(PUR_TAX_AMT,2)) PuramtWOT,SUM(round(PUR_TAX_AMT,2)) PurTax,TAG,SUM(round(PUR_AMT,2)) TOTAL_AMT FROM" _
                                            & " QryVATPURUTRA1 where QryVATPURUTRA1.TAG = 'P' " _
                                            & " and QryVATPURUTRA1." & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                                            & " and QryVATPURUTRA1." & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter _
                                            & strCompIdFilter & strPurType _
                                            & " GROUP BY VAT_TIN,DIST_NAME,INV_NO,INV_DATE,TAG order by 4", Nothing)

                ' Nothing is written when the query returns no rows.
                If dtPurInv.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<PurchaseDetails>" & vbCrLf)
                    For i = 0 To dtPurInv.Rows.Count - 1
                        ' The header elements are repeated inside the root before every invoice
                        ' block, not written once. RetPerdEnd and Period come from dtpFrom only,
                        ' so a range spanning months is labelled with its first month.
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        Filewritestream.Write("<PurchaseInvoiceDetails>" & vbCrLf & "<SelTin>" & dtPurInv.Rows(i).Item("Vat_Tin") & "</SelTin>" & vbCrLf)
                        Filewritestream.Write("<SelName>" & dtPurInv.Rows(i).Item("Dist_Name") & "</SelName>" & vbCrLf)
                        ' The query keeps only TAG 'P', so the first branch is the one taken here.
                        ' Invoice numbers are trimmed and cut to 13 characters, e.g. a
                        ' 16-character number keeps its first 13. The else form puts a double
                        ' quote and DB before that cut, so it can reach 16 characters.
                        If dtPurInv.Rows(i).Item("TAG") = "P" Then
                            Filewritestream.Write("<InvNo>" & VB.Left((Trim(dtPurInv.Rows(i).Item("Inv_No"))), 13) & "</InvNo>" & vbCrLf)
                        Else
                            Filewritestream.Write("<InvNo>" & """DB" & VB.Left((Trim(dtPurInv.Rows(i).Item("Inv_No"))), 13) & "</InvNo>" & vbCrLf)
                        End If
                        Filewritestream.Write("<InvDate>" & Format(dtPurInv.Rows(i).Item("INV_DATE"), "yyyy-MM-dd") & "</InvDate>" & vbCrLf)
                        ' NetVal is the sum of the rounded amount minus the rounded tax. With
                        ' PUR_AMT 118.00 and PUR_TAX_AMT 18.00 the block carries 100.00, 18.00 and
                        ' 118.00, so NetVal plus TaxCh equals TotCh.
                        Filewritestream.Write("<NetVal>" & dtPurInv.Rows(i).Item("PuramtWOT") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>" & dtPurInv.Rows(i).Item("PurTax") & "</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & dtPurInv.Rows(i).Item("Total_Amt") & "</TotCh>" & vbCrLf & "</PurchaseInvoiceDetails>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</PurchaseDetails>")
                    Filewritestream.Close()
                End If
                ' Reset after the purchase export; every purchase run sets it again before
                ' building its query.
                grnOrInvDate = ""

            ElseIf UCase(stype) = "SALES_XML.XLS" Then
                strSaleType = " AND SALESTYPE = 'LOCAL SALES'"
                ' Customer names that are null, empty or have no letter or digit become 'LUMPSUM
                ' '. Grouping includes TAG, so one bill number under two tags yields two rows.
                ' TOTAL uses the same sign rule as the SAL_AMT multiplier, and ordering by
                ' BILL_DATE gives chronological output.
                dtSalesI = SQLCONN.GetDataTable("SELECT case when len(isnull(vat_tin,0))<=10 then '29000000000' else vat_tin end vat_tin,case when replace(CUST_NAME,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' WHEN ISNULL(CUST_NAME,'')='' THEN 'LUMPSUM ' else Cust_Name end CUST_NAME,BILL_NO,BILL_DATE,SUM(round(SAL_AMT,2)-round(SAL_TAX_AMT,2)) *" & SAL_AMT & " SALAMTWOT,SUM(round(SAL_TAX_AMT,2)) *" & SAL_AMT & " SALTAX,TAG,CASE WHEN TAG <> 'SR' THEN SUM(round(SAL_AMT,2)) ELSE SUM(round(SAL_AMT,2))*-1 END TOTAL FROM" _
                                     & " QryVATSALUTRA2 where QryVATSALUTRA2.BILL_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                                     & "  and QryVATSALUTRA2.BILL_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter & strCompIdFilter & " And QryVATSALUTRA2.TAG <> 'C' " _
                                     & strSaleType & "" & strSaleRetFilter & " And QryVATSALUTRA2.TAG <> 'SR' GROUP BY VAT_TIN,CUST_NAME,BILL_NO,BILL_DATE,TAG Order by BILL_DATE", Nothing)

                If dtSalesI.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<SaleDetails>" & vbCrLf)
                    For i = 0 To dtSalesI.Rows.Count - 1
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        Filewritestream.Write("<SaleInvoiceDetails>" & vbCrLf & "<PurTin>" & dtSalesI.Rows(i).Item("Vat_Tin") & "</PurTin>" & vbCrLf)
                        Filewritestream.Write("<PurName>" & dtSalesI.Rows(i).Item("CUST_NAME") & "</PurName>" & vbCrLf)

                        ' Only TAG 'S' rows keep the plain number. Any other tag that passes the
                        ' filters gets a double quote and DB in front of the 13-character cut.
                        If dtSalesI.Rows(i).Item("TAG") = "S" Then
                            Filewritestream.Write("<InvNo>" & VB.Left(Trim(dtSalesI.Rows(i).Item("BILL_NO")), 13) & "</InvNo>" & vbCrLf)
                        Else
                            Filewritestream.Write("<InvNo>" & """DB" & VB.Left(Trim(dtSalesI.Rows(i).Item("BILL_NO")), 13) & "</InvNo>" & vbCrLf)
                        End If

                        Filewritestream.Write("<InvDate>" & Format(dtSalesI.Rows(i).Item("BILL_DATE"), "yyyy-MM-dd") & "</InvDate>" & vbCrLf)
                        Filewritestream.Write("<NetVal>" & dtSalesI.Rows(i).Item("SALAMTWOT") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>" & dtSalesI.Rows(i).Item("SALTAX") & "</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & dtSalesI.Rows(i).Item("TOTAL") & "</TotCh>" & vbCrLf & "</SaleInvoiceDetails>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</SaleDetails>")
                    Filewritestream.Close()
                End If

            ElseIf UCase(stype) = "PURCHASE_RETURN_XML.XLS" Then
                strPurType = " and PRHSTYPE = 'LOCAL PURCHASE' "
                ' Debit notes come from the returns-against-purchase view, one row per return
                ' number and original purchase. PR_AMT is summed without rounding and the total is
                ' amount plus tax, e.g. 250.50 and 12.50 give 263.00 after the #0.00 format below.
                dtPurDebit = SQLCONN.GetDataTable("SELECT CASE WHEN LEN(ISNULL(VAT_TIN,0))<=10 THEN '29000000000' ELSE VAT_TIN END VAT_TIN," & _
                "CASE WHEN replace(DIST_NAME,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' ELSE DIST_NAME END DIST_NAME,PR_NO,PR_DATE,SUM(PR_AMT) PR_Amt ,SUM(PRTAX_AMT) PRTax_Amt,TAG,SUM(PR_AMT+PRTAX_AMT) TotAmt,PUR_NO,PUR_DATE FROM QRYVATPRAGAINSTPUR " & _
                "where QRYVATPRAGAINSTPUR.TAG = 'PR' and QRYVATPRAGAINSTPUR.PR_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter & " and QRYVATPRAGAINSTPUR.PR_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter & strCompIdFilter & "" & strPurType & " GROUP BY VAT_TIN,DIST_NAME,PR_NO,PR_DATE,TAG,PUR_NO,PUR_DATE order by 4", Nothing)
                If dtPurDebit.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<DebitDetails>" & vbCrLf)
                    For i = 0 To dtPurDebit.Rows.Count - 1
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        ' Return blocks carry a TranCode element before the invoice details; the
                        ' credit-note branch does the same.
                        Filewritestream.Write("<TranCode>I</TranCode>" & vbCrLf)
                        Filewritestream.Write("<DebitInvoiceDetails>" & vbCrLf & "<DebitNo>" & dtPurDebit.Rows(i).Item("PR_NO") & "</DebitNo>" & vbCrLf)
                        Filewritestream.Write("<DebitDate>" & Format(dtPurDebit.Rows(i).Item("PR_Date"), "yyyy-MM-dd") & "</DebitDate>" & vbCrLf)

                        ' Prints '-' for a null TIN; the query's CASE turns null TINs into the
                        ' fixed literal before they reach this line.
                        Filewritestream.Write("<SelTin>" & VB.IIf(IsDBNull(dtPurDebit.Rows(i).Item("Vat_Tin")), "-", dtPurDebit.Rows(i).Item("Vat_Tin")) & "</SelTin>" & vbCrLf)
                        ' Removes &, < and > so the name cannot break the XML markup, then keeps
                        ' 30 characters, e.g. 'A & B Traders' becomes 'A  B Traders'.
                        Filewritestream.Write("<SelName>" & VB.Left((Replace(Replace(Replace(dtPurDebit.Rows(i).Item("Dist_Name"), "&", ""), "<", ""), ">", "")), 30) & "</SelName>" & vbCrLf)
                        ' #0.00 gives at least one integer digit and two decimals, e.g. 5 prints
                        ' as 5.00.
                        Filewritestream.Write("<NetVal>" & Format(dtPurDebit.Rows(i).Item("PR_Amt"), "#0.00") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>" & Format(dtPurDebit.Rows(i).Item("PRTax_Amt"), "#0.00") & "</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0.00</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & Format(dtPurDebit.Rows(i).Item("TotAmt"), "#0.00") & "</TotCh>" & vbCrLf)
                        ' OrgInvNo and OrgInvDate link the debit note to the purchase it returns.
                        ' Both are in the grouping, so one return against two purchases produces
                        ' two blocks.
                        Filewritestream.Write("<OrgInvNo>" & dtPurDebit.Rows(i).Item("PUR_NO") & "</OrgInvNo>" & vbCrLf)
                        Filewritestream.Write("<OrgInvDate>" & Format(dtPurDebit.Rows(i).Item("PUR_DATE"), "yyyy-MM-dd") & "</OrgInvDate>" & vbCrLf & "</DebitInvoiceDetails>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</DebitDetails>")
                    Filewritestream.Close()
                End If

            ElseIf UCase(stype) = "SALES_RETURN_XML.XLS" Then
                strSaleType = " AND SALESTYPE = 'LOCAL SALES'"
                ' Unlike the other sales queries, rows with an empty or null customer name are
                ' filtered out here, so the LUMPSUM CASE only rewrites names made of symbols.
                ' Amounts are summed unrounded. There is no ORDER BY, so block order follows the
                ' database.
                dtSalesCredit = SQLCONN.GetDataTable("SELECT CASE WHEN LEN(ISNULL(VAT_TIN,0))<=10 THEN '29000000000' ELSE VAT_TIN END VAT_TIN," & _
               "CASE WHEN replace(CUST_NAME,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' WHEN ISNULL(CUST_NAME,'')='' THEN 'LUMPSUM ' ELSE CUST_NAME END Cust_Name,SR_NO,SR_DATE,SUM(SR_AMT) SR_Amt," & _
               "SUM(SR_TAXAMT) SR_Taxamt,TAG,SUM(SR_AMT)+SUM(SR_TAXAMT) TOTAL,BILL_NO,BILL_DATE FROM QRYVATSRAGAINSTSAL where " & _
               "QRYVATSRAGAINSTSAL.SR_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter & "" & _
               "  and QRYVATSRAGAINSTSAL.SR_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter & strCompIdFilter & "" & _
               " And QRYVATSRAGAINSTSAL.TAG = 'SR' " & strSaleType & " AND ISNULL(CUST_NAME,'')<>'' GROUP BY VAT_TIN,CUST_NAME,SR_NO,SR_DATE,TAG,BILL_NO,BILL_DATE", Nothing)

                If dtSalesCredit.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<CreditDetails>" & vbCrLf)
                    For i = 0 To dtSalesCredit.Rows.Count - 1
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        Filewritestream.Write("<TranCode>I</TranCode>" & vbCrLf)
                        Filewritestream.Write("<CreditInvoiceDetails>" & vbCrLf & "<CreditNo>" & dtSalesCredit.Rows(i).Item("SR_NO") & "</CreditNo>" & vbCrLf)
                        Filewritestream.Write("<CreditDate>" & Format(dtSalesCredit.Rows(i).Item("SR_DATE"), "yyyy-MM-dd") & "</CreditDate>" & vbCrLf)

                        Filewritestream.Write("<PurTin>" & VB.IIf(IsDBNull(dtSalesCredit.Rows(i).Item("Vat_Tin")), "-", dtSalesCredit.Rows(i).Item("Vat_Tin")) & "</PurTin>" & vbCrLf)
                        ' Same markup removal and 30-character cut as the debit branch.
                        Filewritestream.Write("<PurName>" & VB.Left((Replace(Replace(Replace(dtSalesCredit.Rows(i).Item("Cust_Name"), "&", ""), "<", ""), ">", "")), 30) & "</PurName>" & vbCrLf)
                        Filewritestream.Write("<NetVal>" & Format(dtSalesCredit.Rows(i).Item("SR_Amt"), "#0.00") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>" & Format(dtSalesCredit.Rows(i).Item("SR_Taxamt"), "#0.00") & "</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0.00</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & Format(dtSalesCredit.Rows(i).Item("TOTAL"), "#0.00") & "</TotCh>" & vbCrLf)
                        Filewritestream.Write("<OrgInvNo>" & dtSalesCredit.Rows(i).Item("BILL_NO") & "</OrgInvNo>" & vbCrLf)
                        Filewritestream.Write("<OrgInvDate>" & Format(dtSalesCredit.Rows(i).Item("BILL_DATE"), "yyyy-MM-dd") & "</OrgInvDate>" & vbCrLf & "</CreditInvoiceDetails>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</CreditDetails>")
                    Filewritestream.Close()
                End If

            ElseIf UCase(stype) = "CST_PURCHASE_XML.XLS" Then
                ' Same date-column choice as local purchases, reset after this branch.
                If isBasedOnInvDateEnabled = 1 Then
                    grnOrInvDate = "inv_date"
                Else
                    grnOrInvDate = "pur_date"
                End If
                strPurType = " and QryVATPURUTRA1.PRHSTYPE = 'CST PURCHASE' "
                ' dtspc_cond is empty in this method, so it adds nothing to the WHERE clause.
                ' Empty addresses become '.', and a null COMMCODE becomes 1. Qty is grouped as is,
                ' so one invoice with lines of different quantities or commodities yields several
                ' blocks. Order is by state, supplier and form type.
                strCSTCommQry = "SELECT CASE WHEN replace(DIST_NAME,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' ELSE DIST_NAME END DIST_NAME,case when DIST_ADDR  = '' then '.' else DIST_ADDR end DIST_ADDR,STATE,case when len(isnull(vat_tin,0))<=10 then '29000000000' else vat_tin end vat_tin,INV_NO,INV_DATE,COMMNAME,isnull(COMMCODE,1) COMMCODE,SUM(round(PUR_AMT,2))  PURAMT,FORMTYPE,Qty as QTY" _
                              & " FROM QryVATPURUTRA1 where QryVATPURUTRA1.TAG = 'P' " & dtspc_cond & " and QryVATPURUTRA1." & grnOrInvDate & " >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                                 & " and QryVATPURUTRA1." & grnOrInvDate & " <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter _
                                 & strCompIdFilter & "" & strPurType _
                              & " GROUP BY DIST_NAME,DIST_ADDR,STATE,VAT_TIN,INV_NO,INV_DATE,COMMNAME,COMMCODE,FORMTYPE,QTY order by STATE,DIST_NAME,FORMTYPE"
                dtCSTPurDetail = SQLCONN.GetDataTable(strCSTCommQry, Nothing)
                If dtCSTPurDetail.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<ISPur>" & vbCrLf)
                    For i = 0 To dtCSTPurDetail.Rows.Count - 1
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        Filewritestream.Write("<ISPurInv>" & vbCrLf & "<SelTin>" & dtCSTPurDetail.Rows(i).Item("vat_tin") & "</SelTin>" & vbCrLf)
                        ' Null names print a single space; otherwise '/', &, < and > are removed
                        ' and 40 characters kept. The address gets the same 40-character cut but
                        ' keeps '/'.
                        Filewritestream.Write("<SelName>" & IIf(IsDBNull(dtCSTPurDetail.Rows(i).Item("Dist_name")), " ", VB.Left(Replace(Replace(Replace(Replace(dtCSTPurDetail.Rows(i).Item("Dist_name"), "/", ""), "&", ""), "<", ""), ">", ""), 40)) & "</SelName>" & vbCrLf)
                        Filewritestream.Write("<SelAddr>" & VB.Left(Replace(Replace(Replace(dtCSTPurDetail.Rows(i).Item("DIST_ADDR"), "&", ""), "<", ""), ">", ""), 40) & "</SelAddr>" & vbCrLf)
                        Filewritestream.Write("<InvNo>" & VB.Left(Trim(dtCSTPurDetail.Rows(i).Item("INV_NO")), 13) & "</InvNo>" & vbCrLf)
                        Filewritestream.Write("<InvDate>" & Format(dtCSTPurDetail.Rows(i).Item("INV_DATE"), "yyyy-MM-dd") & "</InvDate>" & vbCrLf)
                        ' TaxCh is written as 0 and TotCh repeats the purchase amount. Both use
                        ' the 0.00 format, so 1200 prints as 1200.00.
                        Filewritestream.Write("<NetVal>" & Format(dtCSTPurDetail.Rows(i).Item("PURAMT"), "0.00") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>0</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & Format(dtCSTPurDetail.Rows(i).Item("PURAMT"), "0.00") & "</TotCh>" & vbCrLf)
                        ' Transaction type, sub-commodity and purpose are fixed literals for every
                        ' block. MainComm is the commodity code, or 1 when missing.
                        Filewritestream.Write("<TranType>C</TranType>" & vbCrLf)
                        Filewritestream.Write("<MainComm>" & dtCSTPurDetail.Rows(i).Item("COMMCODE") & "</MainComm>" & vbCrLf)
                        Filewritestream.Write("<SubComm>1</SubComm>" & vbCrLf)
                        ' Left converts the quantity to text and keeps at most 13 characters, e.g.
                        ' 12.5 prints as 12.5.
                        Filewritestream.Write("<Qty>" & VB.Left(dtCSTPurDetail.Rows(i).Item("Qty"), 13) & "</Qty>" & vbCrLf)
                        Filewritestream.Write("<Purpose>1</Purpose>" & vbCrLf & "</ISPurInv>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</ISPur>")
                    Filewritestream.Close()
                End If
                grnOrInvDate = ""
            ElseIf UCase(stype) = "CST_SALES_XML.XLS" Then
                strSaleType = " AND SALESTYPE = 'CST SALES'"
                ' The amount takes the SAL_AMT multiplier and TAG is in GROUP BY. When returns are
                ' not hidden, an SR bill appears as its own block with a negative amount, e.g.
                ' -500.00. SALAMT is the full summed amount with no tax split.
                dtCSTSalesDetail = SQLCONN.GetDataTable("SELECT CASE WHEN replace(CUST_NAME,' ','') NOT LIKE '%[0-9a-zA-Z ]%' THEN 'LUMPSUM ' WHEN ISNULL(CUST_NAME,'')='' THEN 'LUMPSUM ' ELSE CUST_NAME END CUST_NAME,case when CUST_ADDR = '' then '.' else CUST_ADDR end CUST_ADDR,STATE,case when len(isnull(vat_tin,0))<=10 then '29000000000' else vat_tin end vat_tin,BILL_NO,BILL_DATE,COMMNAME,isnull(COMMCODE,1) COMMCODE,SUM(round(SAL_AMT,2)) *" & SAL_AMT & " SALAMT,FORMTYPE,Qty as QTY" _
                                  & " FROM QryVATSALUTRA2 where QryVATSALUTRA2.BILL_DATE >= " & sDateSpliter & Format(dtpFrom, "yyyy-MM-dd") & sDateSpliter _
                                  & "  and QryVATSALUTRA2.BILL_DATE <= " & sDateSpliter & Format(dtpTo, "yyyy-MM-dd") & sDateSpliter _
                                  & strCompIdFilter & " And QryVATSALUTRA2.TAG <> 'C' " _
                                  & strSaleType & "" & strSaleRetFilter _
                                  & " GROUP BY CUST_NAME,CUST_ADDR,STATE,VAT_TIN,BILL_NO,BILL_DATE,COMMNAME,COMMCODE,FORMTYPE,TAG,Qty Order by STATE,CUST_NAME,FORMTYPE", Nothing)
                If dtCSTSalesDetail.Rows.Count > 0 Then
                    Filewritestream.Write("")
                    Filewritestream.Write("<?xml version=" & """1.0""" & "?>" & vbCrLf)
                    Filewritestream.Write("<ISSale>" & vbCrLf)
                    For i = 0 To dtCSTSalesDetail.Rows.Count - 1
                        Filewritestream.Write("<Version>" & 13.11 & "</Version>" & vbCrLf)
                        Filewritestream.Write("<TinNo>" & strVATTIN & "</TinNo>" & vbCrLf)
                        Filewritestream.Write("<RetPerdEnd>" & Year(dtpFrom) & "</RetPerdEnd>" & vbCrLf)
                        Filewritestream.Write("<FilingType>M</FilingType>" & vbCrLf)
                        Filewritestream.Write("<Period>" & Format(Month(dtpFrom), "00") & "</Period>" & vbCrLf)
                        Filewritestream.Write("<ISSalesInv>" & vbCrLf & "<PurTin>" & dtCSTSalesDetail.Rows(i).Item("vat_tin") & "</PurTin>" & vbCrLf)
                        Filewritestream.Write("<PurName>" & IIf(IsDBNull(dtCSTSalesDetail.Rows(i).Item("CUST_NAME")), " ", VB.Left(Replace(Replace(Replace(Replace(dtCSTSalesDetail.Rows(i).Item("CUST_NAME"), "/", ""), "&", ""), "<", ""), ">", ""), 40)) & "</PurName>" & vbCrLf)
                        Filewritestream.Write("<PurAddr>" & VB.Left(Replace(Replace(Replace(dtCSTSalesDetail.Rows(i).Item("CUST_ADDR"), "&", ""), "<", ""), ">", ""), 40) & "</PurAddr>" & vbCrLf)
                        Filewritestream.Write("<InvNo>" & VB.Left(Trim(dtCSTSalesDetail.Rows(i).Item("BILL_NO")), 13) & "</InvNo>" & vbCrLf)
                        Filewritestream.Write("<InvDate>" & Format(dtCSTSalesDetail.Rows(i).Item("BILL_DATE"), "yyyy-MM-dd") & "</InvDate>" & vbCrLf)
                        Filewritestream.Write("<NetVal>" & Format(dtCSTSalesDetail.Rows(i).Item("SALAMT"), "0.00") & "</NetVal>" & vbCrLf)
                        Filewritestream.Write("<TaxCh>0</TaxCh>" & vbCrLf)
                        Filewritestream.Write("<OthCh>0</OthCh>" & vbCrLf)
                        Filewritestream.Write("<TotCh>" & Format(dtCSTSalesDetail.Rows(i).Item("SALAMT"), "0.00") & "</TotCh>" & vbCrLf)
                        ' Sales blocks use TranType E1 where purchases use C. As in the purchase
                        ' branch, TaxCh is 0 and TotCh equals NetVal.
                        Filewritestream.Write("<TranType>E1</TranType>" & vbCrLf)
                        Filewritestream.Write("<MainComm>" & dtCSTSalesDetail.Rows(i).Item("COMMCODE") & "</MainComm>" & vbCrLf)
                        Filewritestream.Write("<SubComm>1</SubComm>" & vbCrLf)

                        Filewritestream.Write("<Qty>" & VB.Left(dtCSTSalesDetail.Rows(i).Item("Qty"), 13) & "</Qty>" & vbCrLf & "</ISSalesInv>" & vbCrLf & vbCrLf)
                    Next
                    Filewritestream.Write("</ISSale>")
                    Filewritestream.Close()
                End If
            End If
            ' Closes the stream on every path that reaches here, including unknown types and empty
            ' results where no branch closed it. Calling Close on a StreamWriter that is already
            ' closed is allowed.
            Filewritestream.Close()
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failed export looks the same to the caller
            ' as a successful one. The file written so far is closed.
            If Filewritestream IsNot Nothing Then Filewritestream.Close()
            WriteErrorLog(ex.Message, True, "Functions", "Karnatakaefile", False, "")
        End Try
    End Function


End Class
