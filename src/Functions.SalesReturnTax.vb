' Computes the VAT effect of sales returns and cancelled sales over a date range, per tax
' percentage, and records it. GetSlsReturnTax first totals returns from QryVATSalesRetDtl and
' cancelled bills (STATUS 'C') from QryVATSalesDtl into two per-slab arrays. It then stages both
' arrays in the scratch table tblTotSlsRet so the database can merge slabs that occur in both. The
' merged rows are appended to vat_values under the tag SRBC, or SRBCMRP when only MRP-taxed rows
' are wanted, and the scratch table is dropped. The shared flags iHideReturn, iHideCancel and
' iSalWOCT, the connection SQLCONN and the company code iglbCompCode decide which rows take part.
Partial Public Class Functions

#Region "VAT Return"

    ''' <summary>
    ''' Returns the tax plus surcharge summed over every included return slab and cancelled-sale
    ''' slab. For example, returns with tax 100 and surcharge 5 plus cancellations with tax 40 and
    ''' surcharge 2 give 147. Any exception is logged and swallowed, so a failure in the later table
    ''' steps still returns the computed total, while a failure before it returns 0.
    ''' </summary>
    Public Function GetSlsReturnTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpSal As Boolean = False) As Double
        'Parameters: From Date, To Date
        Dim TotRetArray(,) As Double
        Dim TotCancelArray(,) As Double
        ' Uses the same layout as the two arrays above except in columns 6 to 9, which hold tax
        ' before amount (CST tax, CST amount, WO tax, WO amount), following the column order of
        ' the grouped query.
        Dim TotRetTaxArray(,) As Double
        Dim SalesRetData As New DataTable
        Dim TotRetSalesData As DataTable
        Dim TotRetTaxData As DataTable
        Try
            ' Accumulates across both the return pass and the cancellation pass and becomes the
            ' function result.
            Dim dSlsTags As Double
            Dim i As Integer
            Dim j As Integer
            Dim iCanRowNo As Integer
            ' Next free row in whichever array is being filled; it starts at 0 by default for
            ' returns and is reset before the cancellation pass.
            Dim k As Integer
            Dim sSqlStr As String = ""
            Dim strSalesRetSum As String
            Dim lRetTurnovr As Double
            Dim lCancelledAmount As Double
            Dim lSRTax As Double
            Dim lSRDisAmt As Double
            Dim lSRInctax As Double
            Dim lSRSurAmt As Double
            ' Placed in front of sCTCondition in the queries for iIncludeMedicalItems = 1; it is
            ' empty here, so it adds no condition.
            Dim sBillWise As String = ""
            Dim lCSTTax As Double
            Dim lCSTAmount As Double
            Dim lWOTax As Double
            Dim lWOAmount As Double
            Dim lMRPValueSRet As Double
            Dim lMRPTaxSRet As Double
            Dim sRetOrCanTaxPerc As String
            Dim sCTCondition As String
            ' The condition ends in "And " because it sits directly before the date test in every
            ' WHERE clause.
            If iSalWOCT = 1 Then
                sCTCondition = " BillType <> 'CT' And "
            Else
                sCTCondition = ""
            End If
            Dim sMRPConditionSales As String
            Dim SRBCVAT As String
            ' The MRP filter is added to all four queries, and the tag marks the vat_values rows
            ' this run writes, so MRP runs and ordinary runs can be told apart.
            If bMrpSal = True Then
                sMRPConditionSales = " And TAXON = 'MRP' "
                SRBCVAT = "SRBCMRP"
            Else
                sMRPConditionSales = ""
                SRBCVAT = "SRBC"
            End If

            ' Returns are gathered only when iHideReturn is 0; otherwise TotRetArray stays
            ' unallocated, and the later insert loop is guarded by the same flag.
            If iHideReturn = 0 Then

                If iIncludeMedicalItems = 1 Then
                    sSqlStr = "SELECT DISTINCT STaxPerc From QryVATSalesRetDtl Where " & sBillWise & sCTCondition & " SRDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SRDATE  <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales
                ElseIf iIncludeMedicalItems = 0 Then
                    sSqlStr = "SELECT DISTINCT STaxPerc From QryVATSalesRetDtl Where " & sCTCondition & " SRDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SRDATE  <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales
                End If
                TotRetSalesData = SQLCONN.GetDataTable(sSqlStr, Nothing)
                ' The upper bound is inclusive, so this gives Count+1 rows; with 3 slabs the rows
                ' are 0 to 3, rows 0 to 2 are filled and the last row is never read.
                ReDim TotRetArray(TotRetSalesData.Rows.Count, 11)

                ' One pass per distinct return percentage; every running total is zeroed first so
                ' nothing carries over from the previous slab.
                For i = 0 To TotRetSalesData.Rows.Count - 1
                    lSRTax = 0
                    lRetTurnovr = 0
                    lSRDisAmt = 0
                    lSRInctax = 0
                    lSRSurAmt = 0
                    lCSTAmount = 0
                    lCSTTax = 0
                    lWOAmount = 0
                    lWOTax = 0
                    lMRPValueSRet = 0
                    lMRPTaxSRet = 0

                    ' Each slab query subtracts tax and surcharge from the gross return amount to
                    ' get net turnover (gross 1150, tax 100, surcharge 50 gives 1000). It also
                    ' splits the sums into one row per SlsType/PrhsType pair so CST groups can be
                    ' picked out below.
                    If iIncludeMedicalItems = 1 Then
                        'Grouped by slstype and prhstype for each taxslab
                        strSalesRetSum = "SELECT sum(SalesRetAmt)- sum(SlsTaxRetAmt)- sum(Surcharge) As TotSalesRetAmt, sum(SlsTaxRetAmt) As TotSalesTaxRetAmt," & _
                        " sum(SlsDiscAmt) As TotSalesDiscAmt, sum(IncTaxAmt) As TotsalesIncTaxAmt, sum(Surcharge) as TotSurchargeAmt," & _
                                    "SlsType,PrhsType,Sum(MRPVALUE) AS MRPVAL,sum(MRPTAXVALUE) AS MRPTAX" & _
                                    " FROM qryVATSalesRetDtl " & _
                                    "WHERE  COMPID = '" & iglbCompCode & "' and " & sBillWise & sCTCondition & " SRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and SRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales & " AND STaxPerc =" & TotRetSalesData.Rows(i).Item("STaxPerc") & " Group By SlsType,PrhsType"
                    Else
                        strSalesRetSum = "SELECT sum(SalesRetAmt)-sum(SlsTaxRetAmt) -sum(Surcharge) As TotSalesRetAmt,sum(SlsTaxRetAmt) As TotSalesTaxRetAmt," & _
                                    " sum(SlsDiscAmt) As TotSalesDiscAmt, sum(IncTaxAmt) As TotsalesIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType " & _
                         ",Sum(MRPVALUE) AS MRPVAL,sum(MRPTAXVALUE) AS MRPTAX" & _
                         " FROM qryVATSalesRetDtl " & _
                                    "WHERE  COMPID = '" & iglbCompCode & "' and " & sCTCondition & " SRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and SRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales & " AND STaxPerc =" & TotRetSalesData.Rows(i).Item("STaxPerc") & " " & " Group By SlsType,PrhsType"
                    End If
                    SalesRetData = SQLCONN.GetDataTable(strSalesRetSum, Nothing)
                    For j = 0 To SalesRetData.Rows.Count - 1
                        ' A group is skipped when any of these four sums is NULL, which SUM
                        ' returns when every value it covers is NULL.
                        If Not (IsDBNull(SalesRetData.Rows(j).Item("TotSalesRetAmt")) Or IsDBNull(SalesRetData.Rows(j).Item("TotSalesTaxRetAmt")) Or IsDBNull(SalesRetData.Rows(j).Item("TotSalesDiscAmt")) Or IsDBNull(SalesRetData.Rows(j).Item("TotsalesIncTaxAmt"))) Then
                            lSRTax = lSRTax + SalesRetData.Rows(j).Item("TotSalesTaxRetAmt")
                            lRetTurnovr = lRetTurnovr + SalesRetData.Rows(j).Item("TotSalesRetAmt")
                            lSRDisAmt = lSRDisAmt + SalesRetData.Rows(j).Item("TotSalesDiscAmt")
                            lSRInctax = lSRInctax + SalesRetData.Rows(j).Item("TotsalesIncTaxAmt")
                            lSRSurAmt = lSRSurAmt + SalesRetData.Rows(j).Item("TotSurchargeAmt")
                            lMRPValueSRet = lMRPValueSRet + SalesRetData.Rows(j).Item("MRPVAL")
                            lMRPTaxSRet = lMRPTaxSRet + SalesRetData.Rows(j).Item("MRPTAX")

                            ' UCase makes the match case-insensitive. CST groups are counted again
                            ' in their own buckets while staying in the slab totals, so each
                            ' bucket is a subset of the totals, and one group can land in both
                            ' buckets.
                            If UCase(SalesRetData.Rows(j).Item("SlsType")) = "CST SALES" Then
                                lCSTTax = lCSTTax + SalesRetData.Rows(j).Item("TotSalesTaxRetAmt")
                                lCSTAmount = lCSTAmount + SalesRetData.Rows(j).Item("TotSalesRetAmt")
                            End If
                            If UCase(SalesRetData.Rows(j).Item("PrhsType")) = "CST PURCHASE" Then
                                lWOTax = lWOTax + SalesRetData.Rows(j).Item("TotSalesTaxRetAmt")
                                lWOAmount = lWOAmount + SalesRetData.Rows(j).Item("TotSalesRetAmt")
                            End If
                        End If
                    Next

                    ' The slab row is written even when every group was skipped or none came back,
                    ' leaving zeros beside its percentage.
                    TotRetArray(k, 0) = CDbl(TotRetSalesData.Rows(i).Item("STaxPerc"))
                    TotRetArray(k, 1) = lSRTax
                    TotRetArray(k, 2) = lRetTurnovr
                    TotRetArray(k, 3) = lSRDisAmt
                    TotRetArray(k, 4) = lSRInctax
                    TotRetArray(k, 5) = lSRSurAmt
                    TotRetArray(k, 6) = lCSTAmount
                    TotRetArray(k, 7) = lCSTTax
                    TotRetArray(k, 8) = lWOAmount
                    TotRetArray(k, 9) = lWOTax
                    TotRetArray(k, 10) = lMRPValueSRet
                    TotRetArray(k, 11) = lMRPTaxSRet
                    k = k + 1
                    ' Return tax and surcharge feed the function result here.
                    dSlsTags = dSlsTags + lSRTax + lSRSurAmt

                Next
            End If
            ' The variable is reused below for the list of cancelled-sale percentages.
            TotRetSalesData = Nothing

            ' Cancelled sales are bills with STATUS 'C' in the same date window, summed by the
            ' same steps as returns but using SDate and TaxPerc in place of SRDate and STaxPerc.
            If iHideCancel = 0 Then

                If iIncludeMedicalItems = 1 Then
                    sSqlStr = "SELECT DISTINCT TaxPerc From QryVATSalesDtl Where " & sBillWise & sCTCondition & " STATUS = 'C' AND SDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales
                ElseIf iIncludeMedicalItems = 0 Then
                    sSqlStr = "SELECT DISTINCT TaxPerc From QryVATSalesDtl Where " & sCTCondition & " STATUS = 'C' AND SDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " And SDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales
                End If

                TotRetSalesData = SQLCONN.GetDataTable(sSqlStr, Nothing)
                ReDim TotCancelArray(TotRetSalesData.Rows.Count, 11)
                ' Reset so cancelled slabs fill TotCancelArray from row 0 rather than continuing
                ' after the return rows.
                k = 0
                For i = 0 To TotRetSalesData.Rows.Count - 1
                    ' Here the percentage is stored before the sums, unlike in the return pass;
                    ' the finished row has the same layout.
                    TotCancelArray(k, 0) = CDbl(TotRetSalesData.Rows(i).Item("TaxPerc"))
                    lSRTax = 0
                    lCancelledAmount = 0
                    lSRDisAmt = 0
                    lSRInctax = 0
                    lSRSurAmt = 0
                    lCSTAmount = 0
                    lCSTTax = 0
                    lWOAmount = 0
                    lWOTax = 0
                    lMRPValueSRet = 0
                    lMRPTaxSRet = 0
                    If iIncludeMedicalItems = 1 Then
                        SalesRetData = SQLCONN.GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt) - sum(Surcharge) as TotSlsAmt, " & _
                                            "sum(SlsTaxAmt) as TotSTaxamt, sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, " & _
                                            "sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType, sum(mrpvalue) as mrpval, sum(mrptaxvalue) as mrptax" & _
                                            " from qryVATSalesDtl " & _
                                            "WHERE  COMPID = '" & iglbCompCode & "' and " & sBillWise & sCTCondition & " sdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and sdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales & " AND STATUS = 'C' AND TaxPerc = " & TotRetSalesData.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", Nothing)
                    Else
                        SalesRetData = SQLCONN.GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, " & _
                                            "sum(SlsTaxAmt) as TotSTaxamt, sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, " & _
                                            "sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType, sum(mrpvalue) as mrpval, sum(mrptaxvalue) as mrptax " & _
                                             " from qryVATSalesDtl " & _
                                              "WHERE  COMPID = '" & iglbCompCode & "' and " & sCTCondition & " sdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and sdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sMRPConditionSales & " AND STATUS = 'C'  AND TaxPerc = " & TotRetSalesData.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", Nothing)

                    End If

                    ' Uses the same NULL rule and CST bucket logic as the return pass. The code
                    ' reads TotSTaxAmt although the query names the column TotSTaxamt; DataRow
                    ' lookup by column name falls back to a case-insensitive match, so both refer
                    ' to the same column.
                    For iCanRowNo = 0 To SalesRetData.Rows.Count - 1
                        If Not (IsDBNull(SalesRetData.Rows(iCanRowNo).Item("TotSlsAmt")) Or IsDBNull(SalesRetData.Rows(iCanRowNo).Item("TotSTaxamt")) Or IsDBNull(SalesRetData.Rows(iCanRowNo).Item("TotSDiscAmt")) Or IsDBNull(SalesRetData.Rows(iCanRowNo).Item("TotIncTaxAmt"))) Then
                            lSRTax = lSRTax + SalesRetData.Rows(iCanRowNo).Item("TotSTaxAmt")
                            lCancelledAmount = lCancelledAmount + SalesRetData.Rows(iCanRowNo).Item("TotSlsAmt")
                            lSRDisAmt = lSRDisAmt + SalesRetData.Rows(iCanRowNo).Item("TotSDiscAmt")
                            lSRInctax = lSRInctax + SalesRetData.Rows(iCanRowNo).Item("TotIncTaxAmt")
                            lSRSurAmt = lSRSurAmt + SalesRetData.Rows(iCanRowNo).Item("TotSurchargeAmt")
                            lMRPValueSRet = lMRPValueSRet + SalesRetData.Rows(iCanRowNo).Item("mrpval")
                            lMRPTaxSRet = lMRPTaxSRet + SalesRetData.Rows(iCanRowNo).Item("mrptax")
                            If UCase(SalesRetData.Rows(iCanRowNo).Item("SlsType")) = "CST SALES" Then
                                lCSTTax = lCSTTax + SalesRetData.Rows(iCanRowNo).Item("TotSTaxAmt")
                                lCSTAmount = lCSTAmount + SalesRetData.Rows(iCanRowNo).Item("TotSlsAmt")
                            End If
                            If UCase(SalesRetData.Rows(iCanRowNo).Item("PrhsType")) = "CST PURCHASE" Then
                                lWOTax = lWOTax + SalesRetData.Rows(iCanRowNo).Item("TotSTaxAmt")
                                lWOAmount = lWOAmount + SalesRetData.Rows(iCanRowNo).Item("TotSlsAmt")
                            End If
                        End If
                    Next
                    ' Cancelled tax and surcharge add to the same total as returns.
                    dSlsTags = dSlsTags + lSRTax + lSRSurAmt
                    TotCancelArray(k, 1) = lSRTax
                    TotCancelArray(k, 2) = lCancelledAmount
                    TotCancelArray(k, 3) = lSRDisAmt
                    TotCancelArray(k, 4) = lSRInctax
                    TotCancelArray(k, 5) = lSRSurAmt
                    TotCancelArray(k, 6) = lCSTAmount
                    TotCancelArray(k, 7) = lCSTTax
                    TotCancelArray(k, 8) = lWOAmount
                    TotCancelArray(k, 9) = lWOTax
                    TotCancelArray(k, 10) = lMRPValueSRet
                    TotCancelArray(k, 11) = lMRPTaxSRet
                    k = k + 1

                Next
            End If
            ' Assigning to the function name fixes the result now, so the steps below cannot
            ' change it, and an exception in them still leaves this total as the return value.
            GetSlsReturnTax = dSlsTags

            ' Every column of the scratch table is created with this SQL type.
            sRetOrCanTaxPerc = "float"
            ' A user table (xtype 'U') with this name in dbname is dropped first, so a table left
            ' behind by an earlier run, such as one that failed before its final drop, does not
            ' make CREATE fail.
            SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'tblTotSlsRet' AND xtype='U') " & vbTab & _
                               "DROP table tblTotSlsRet", True, Nothing, 30000)
            SQLCONN.ExecuteQry("Create table tblTotSlsRet (TaxPerc " & sRetOrCanTaxPerc & ", TaxAmt " & sRetOrCanTaxPerc & " , " & _
                                       "PurRetAmt  " & sRetOrCanTaxPerc & ", DiscAmt " & sRetOrCanTaxPerc & ", " & _
                                       "IncTaxAmt " & sRetOrCanTaxPerc & ", SurchargeAmt " & sRetOrCanTaxPerc & ", CSTTaxAmt " & sRetOrCanTaxPerc & " , CSTPurRetAmt" & _
                                       "  " & sRetOrCanTaxPerc & ", WOTaxAmt " & sRetOrCanTaxPerc & " , WOPurRetAmt  " & sRetOrCanTaxPerc & ", MRPval " & sRetOrCanTaxPerc & ", MRPTax " & sRetOrCanTaxPerc & ")", True, Nothing, 30000)

            ' The inserts swap columns 6/7 and 8/9, so tax values go to the tax columns and
            ' amounts to the amount columns.
            If iHideReturn = 0 Then
                ' Stops at UBound-1 to skip the spare row added by ReDim.
                For i = 0 To UBound(TotRetArray, 1) - 1
                    'Sales Ret tax perc filter
                    SQLCONN.ExecuteQry("Insert into tblTotSlsRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt, Inctaxamt, SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt,MRPVal,MRPTax) values (" & _
                                                        TotRetArray(i, 0) & "," & TotRetArray(i, 1) & "," & TotRetArray(i, 2) & ", " & TotRetArray(i, 3) & ", " & TotRetArray(i, 4) & "," & _
                                                        TotRetArray(i, 5) & ", " & TotRetArray(i, 7) & ", " & TotRetArray(i, 6) & ", " & TotRetArray(i, 9) & ", " & TotRetArray(i, 8) & ", " & TotRetArray(i, 10) & ", " & TotRetArray(i, 11) & ")", True, Nothing, 30000)
                Next

            End If
            ' Cancelled slabs are staged next to return slabs; a percentage present in both
            ' appears twice until the grouping query below merges it.
            If iHideCancel = 0 Then
                'Summary: giving insert for cancelled TaxPerc
                For i = 0 To UBound(TotCancelArray, 1) - 1
                    SQLCONN.ExecuteQry("Insert into tblTotSlsRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt, IncTaxAmt, SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt,MRPVal,MRPTax) values (" & _
                                       TotCancelArray(i, 0) & "," & TotCancelArray(i, 1) & "," & TotCancelArray(i, 2) & ", " & TotCancelArray(i, 3) & ", " & TotCancelArray(i, 4) & "," & _
                                        TotCancelArray(i, 5) & "," & TotCancelArray(i, 7) & "," & TotCancelArray(i, 6) & "," & TotCancelArray(i, 9) & "," & TotCancelArray(i, 8) & "," & TotCancelArray(i, 10) & "," & TotCancelArray(i, 11) & ")", True, Nothing, 30000)
                Next
            End If

            ' Grouping by TaxPerc merges return and cancellation rows with the same stored float
            ' percentage. For example, a 5 slab with return tax 30 and cancelled tax 20 becomes
            ' one row with tax 50.
            TotRetTaxData = SQLCONN.GetDataTable("Select TaxPerc , sum(TaxAmt) As TotTaxForPerc , sum(PurRetAmt) as TotRetAmtForPerc, " & _
                                                     "sum(DiscAmt) as TotRetDiscAmtForPerc, sum(IncTaxAmt) as TotretIncTaxAmt, " & _
                                                     "sum(SurchargeAmt) as TotretSurchargAmt, sum(CSTTaxAmt) As TotCSTTaxForPerc , sum(CSTPurRetAmt) as TotCSTRetAmtForPerc, " & _
                                                       "sum(WOTaxAmt) As TotWOTaxForPerc , sum(WOPurRetAmt) as TotWORetAmtForPerc,sum(mrpval) as mrpval,sum(mrptax) as mrptax  from tblTotSlsRet group by TaxPerc", Nothing)


            ' Again Count+1 rows, of which the last is left unused.
            ReDim TotRetTaxArray(TotRetTaxData.Rows.Count, 11)
            For i = 0 To TotRetTaxData.Rows.Count - 1
                TotRetTaxArray(i, 0) = CDbl(TotRetTaxData.Rows(i).Item("TaxPerc"))
                TotRetTaxArray(i, 1) = CDbl(TotRetTaxData.Rows(i).Item("TotTaxForPerc"))
                TotRetTaxArray(i, 2) = CDbl(TotRetTaxData.Rows(i).Item("TotRetAmtForPerc"))
                TotRetTaxArray(i, 3) = CDbl(TotRetTaxData.Rows(i).Item("TotRetDiscAmtForPerc"))
                TotRetTaxArray(i, 4) = CDbl(TotRetTaxData.Rows(i).Item("TotretIncTaxAmt"))
                TotRetTaxArray(i, 5) = CDbl(TotRetTaxData.Rows(i).Item("TotretSurchargAmt"))
                TotRetTaxArray(i, 6) = CDbl(TotRetTaxData.Rows(i).Item("TotCSTTaxForPerc"))
                TotRetTaxArray(i, 7) = CDbl(TotRetTaxData.Rows(i).Item("TotCSTRetAmtForPerc"))
                TotRetTaxArray(i, 8) = CDbl(TotRetTaxData.Rows(i).Item("TotWOTaxForPerc"))
                TotRetTaxArray(i, 9) = CDbl(TotRetTaxData.Rows(i).Item("TotWORetAmtForPerc"))
                TotRetTaxArray(i, 10) = CDbl(TotRetTaxData.Rows(i).Item("mrpval"))
                TotRetTaxArray(i, 11) = CDbl(TotRetTaxData.Rows(i).Item("mrptax"))
            Next

            ' Dropped as soon as its rows are read, since only TotRetTaxArray is needed from here
            ' on.
            SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'tblTotSlsRet' AND xtype='U') " & vbTab & _
                               "DROP table tblTotSlsRet", True, Nothing, 30000)

            ' Appends one vat_values row per merged slab, tagged with SRBCVAT. The transaction
            ' amount takes column 2 and the tax column 1, and columns 7/6 and 9/8 are reordered
            ' into amount-then-tax for the CST and WO fields. Nothing here removes earlier rows
            ' with the same tag.
            For i = 0 To UBound(TotRetTaxArray, 1) - 1
                SQLCONN.ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_Inctaxamt," & _
                                 " vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt,vv_mrpval,vv_mrptax) values (" & _
                                 TotRetTaxArray(i, 0) & "," & TotRetTaxArray(i, 2) & "," & TotRetTaxArray(i, 1) & ",'" & SRBCVAT & "', " & _
                                 TotRetTaxArray(i, 3) & ", " & TotRetTaxArray(i, 4) & ", " & TotRetTaxArray(i, 7) & ", " & TotRetTaxArray(i, 6) & ", " & TotRetTaxArray(i, 9) & ", " & TotRetTaxArray(i, 8) & "," & TotRetTaxArray(i, 5) & "," & TotRetTaxArray(i, 10) & "," & TotRetTaxArray(i, 11) & ")", True, Nothing, 30000)
            Next

        Catch ex As Exception
            ' The error is logged under the class and method names and is not rethrown.
            WriteErrorLog(ex.Message, True, "Functions", "GetSlsReturnTax", False, "")
        End Try
    End Function

#End Region

End Class
