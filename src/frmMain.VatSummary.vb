' Builds an HTML VAT summary report on disk for the period held in CoMMonVariable.dtFrom and dtTo.
' It clears the vat_values table and calls four obj methods with the formatted dates, then reads
' that table back. The reads use GET_Sum_VAT_VALUES, GETVAT_VALUES and direct SQL sums, and each
' table row is written through the form-level objWriter, with section titles coming from Header.
' The order matters: vat_values is read only after the delete and the four obj calls, so every
' figure reflects this run's period. The report has three tables: overall totals, sales by tax
' rate, and purchases by tax rate.
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Data
Imports Ionic.Zip


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes apppath\VatSummary.html. Every data row has seven cells: a label, amount, tax, return
    ''' amount, return tax, net amount (amount minus return) and net tax (tax minus return tax). For
    ''' example, sales of 1000 with tax 50 and returns of 100 with return tax 5 give a Total amt of
    ''' 900 and a Total tax of 45. The method returns nothing and reports failure only through the
    ''' error log.
    ''' </summary>
    Public Sub createVatsummary()
        ' Everything from opening the file to closing it sits in one Try, so any failing query or
        ' write jumps straight to the Catch below.
        Try

            Dim strHtml As String
            Dim filecomplete As String
            ' The file name is fixed, so each run replaces the report from the previous run rather
            ' than keeping dated copies.
            filecomplete = CoMMonVariable.apppath & "\VatSummary.html"
            ' An existing report is removed before the writer is opened, so the new file starts
            ' empty.
            If (File.Exists(filecomplete)) Then
                File.Delete(filecomplete)
            End If

            ' objWriter is a field of the form rather than a local, which is what lets the Catch
            ' block reach and close it. Writing an empty string adds no content.
            objWriter = New System.IO.StreamWriter(filecomplete)
            objWriter.Write("")
            ' Every row of vat_values is deleted first. Rows that existed before this run
            ' therefore cannot leak into any of the sums below. The last argument, 30000, is
            ' passed as-is to ExecuteQry.
            CoMMonVariable.SQLCONN.ExecuteQry("delete from vat_values ", True, Nothing, 30000)
            ' The four obj calls all receive the same dates formatted with dteFormat, plus the
            ' same trailing arguments 1 and False. They run in a fixed order: purchase returns,
            ' purchases, sales returns, sales.
            obj.GetPrhsReturnTax(Format(CoMMonVariable.dtFrom, CoMMonVariable.dteFormat), Format(CoMMonVariable.dtTo, CoMMonVariable.dteFormat), 1, False)
            obj.GetTotalPurchaseTax(Format(CoMMonVariable.dtFrom, CoMMonVariable.dteFormat), Format(CoMMonVariable.dtTo, CoMMonVariable.dteFormat), 1, False)

            obj.GetSlsReturnTax(Format(CoMMonVariable.dtFrom, CoMMonVariable.dteFormat), Format(CoMMonVariable.dtTo, CoMMonVariable.dteFormat), 1, False)
            obj.GetTotalSalesTax(Format(CoMMonVariable.dtFrom, CoMMonVariable.dteFormat), Format(CoMMonVariable.dtTo, CoMMonVariable.dteFormat), 1, False)
            ' Keeps a full snapshot of vat_values on CoMMonVariable. Nothing in this method reads
            ' DT_vat_value again; all later figures come from fresh queries.
            CoMMonVariable.DT_vat_value = CoMMonVariable.SQLCONN.GetDataTable("SELECT * FROM VAT_VALUES", Nothing)


            ' The stylesheet link is relative, so the browser looks for sample.css beside
            ' VatSummary.html in apppath.
            strHtml = "<html> <head> </head><link href='sample.css' rel='stylesheet'><body>"
            objWriter.Write(strHtml)
            Call Header("VAT SUMMARY", "C", 3)
            Call Header("Total summary", "L", 4)
            strHtml = "<table  class='bordered-table'>"
            objWriter.Write(strHtml)
            ' Column widths add up to 100%: the label takes 40% and each of the six figure columns
            ' takes 10%.
            strHtml = "<tr><th  width=40%  > Total  </th> <th  width=10% >Sale amt </th> <th  width=10%>sales tax</th> <th  width=10%>Return amt </th> <th  width=10%>Return tax</th> <th  width=10%>Total amt</th> <th  width=10%>Total tax</th>  </tr>"
            objWriter.Write(strHtml)
            Dim totalsaleamt_L As Double
            Dim totaltaxamt_L As Double
            Dim totalsalereturnamt_L As Double
            Dim totalsalereturntaxamt_L As Double

            Dim totalsaleamt_CST As Double
            Dim totaltaxamt_CST As Double
            Dim totalsalereturnamt_CST As Double
            Dim totalsalereturntaxamt_CST As Double

            ' In vat_values, VV_TAG 'S' marks sales, 'SRBC' sales returns, 'P' purchases and
            ' 'PRPC' purchase returns. Local amounts sit in VV_TRANSAMT and VV_TAXAMT, and CST
            ' amounts in VV_CSTAMT and VV_CSTTAXAMT.
            totalsaleamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            ' Each sum is a separate call with a filter and a column name. Local and CST figures
            ' are kept in separate variables so they can be added together per column in the row
            ' below.
            totaltaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            totalsalereturnamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            totalsalereturntaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")

            totalsaleamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            totaltaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            totalsalereturnamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            totalsalereturntaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")

            ' Every cell adds local and CST together. For example, local sales 1000 plus CST sales
            ' 500 give 1500, and returns of 100 plus 50 give 150, so Total amt is 1350. The
            ' Doubles are concatenated straight into the HTML, so their text uses default number
            ' formatting with no fixed decimal places.
            strHtml = ("<tr><td>Total sales (Local+CST) amount </td>  <td align='right'>" & (totalsaleamt_L + totalsaleamt_CST) & " </td> <td>" & (totaltaxamt_L + totaltaxamt_CST) & "</td> <td>" & (totalsalereturnamt_L + totalsalereturnamt_CST) & " </td> <td>" & (totalsalereturntaxamt_L + totalsalereturntaxamt_CST) & "</td> <td>" & (totalsaleamt_L + totalsaleamt_CST - (totalsalereturnamt_L + totalsalereturnamt_CST)) & " </td> <td>" & (totaltaxamt_L + totaltaxamt_CST - (totalsalereturntaxamt_L + totalsalereturntaxamt_CST)) & "</td>  </tr>")
            objWriter.Write(strHtml)
            Dim totalpurchaseamt_L As Double
            Dim totalpurchasetaxamt_L As Double
            Dim totalpurchasereturnamt_L As Double
            Dim totalpurchasereturntaxamt_L As Double


            Dim totalpurchaseamt_CST As Double
            Dim totalpurchasetaxamt_CST As Double
            Dim totalpurchasereturnamt_CST As Double
            Dim totalpurchasereturntaxamt_CST As Double

            ' These are the same eight sums as for sales, taken over purchase rows ('P') and
            ' purchase return rows ('PRPC').
            totalpurchaseamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            totalpurchasetaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            totalpurchasereturnamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            totalpurchasereturntaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")


            totalpurchaseamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            totalpurchasetaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            totalpurchasereturnamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            totalpurchasereturntaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            ' The purchase row follows the sales row's layout. Each cell is the local figure plus
            ' the CST figure, and the last two cells are purchases minus purchase returns.
            strHtml = ("<tr><td>Total Purchase (Local+CST) amount </td>  <td>" & (totalpurchaseamt_L + totalpurchaseamt_CST) & " </td> <td>" & (totalpurchasetaxamt_L + totalpurchasetaxamt_CST) & "</td> <td>" & (totalpurchasereturnamt_L + totalpurchasereturnamt_CST) & " </td> <td>" & (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST) & "</td> <td>" & (totalpurchaseamt_L + totalpurchaseamt_CST - (totalpurchasereturnamt_L + totalpurchasereturnamt_CST)) & " </td> <td>" & (totalpurchasetaxamt_L + totalpurchasetaxamt_CST - (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST)) & "</td> </tr>")
            objWriter.Write(strHtml)

            ' Each cell is the sales figure minus the matching purchase figure. The two net cells
            ' work out as (sales − purchases) − (sales returns − purchase returns). For example,
            ' sales 1500, purchases 800, sales returns 150 and purchase returns 30 give 1500 − 800
            ' − 150 + 30 = 580. The net tax cell is computed the same way from the tax columns.
            strHtml = ("<tr><tH>Total payable tax  amount </th>  <th>" & (totalsaleamt_L + totalsaleamt_CST - (totalpurchaseamt_L + totalpurchaseamt_CST)) & " </th> <th>" & (totaltaxamt_L + totaltaxamt_CST - (totalpurchasetaxamt_L + totalpurchasetaxamt_CST)) & "</th> <th>" & (totalsalereturnamt_L + totalsalereturnamt_CST - (totalpurchasereturnamt_L + totalpurchasereturnamt_CST)) & " </th> <th>" & (totalsalereturntaxamt_L + totalsalereturntaxamt_CST - (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST)) & "</th> <th>" & (totalsaleamt_L + totalsaleamt_CST - (totalpurchaseamt_L + totalpurchaseamt_CST) - (totalsalereturnamt_L + totalsalereturnamt_CST) + (totalpurchasereturnamt_L + totalpurchasereturnamt_CST)) & " </th> <th>" & (totaltaxamt_L + totaltaxamt_CST - (totalpurchasetaxamt_L + totalpurchasetaxamt_CST) - (totalsalereturntaxamt_L + totalsalereturntaxamt_CST) + (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST)) & "</th>  </tr>")
            objWriter.Write(strHtml)
            strHtml = ("</table>")
            objWriter.Write(strHtml)
            ' The next table breaks sales down by rate. It has one pair of rows (Local and CST)
            ' per registered non-zero rate, followed by rows for unregistered rates, zero-rate
            ' sales and a grand total.
            Call Header("Local sale percentage wise", "L", 4)
            ' Zero rates are left out here because zero-rate sales get their own "excempted" rows
            ' after the loop. If the same rate appears twice in vat_register, its pair of rows is
            ' printed twice.
            Dim Dt_taxrates As DataTable = CoMMonVariable.SQLCONN.GetDataTable("select TAXPERC from vat_register where TAXPERC<>0", Nothing)
            strHtml = ("<table  class='bordered-table' >")
            objWriter.Write(strHtml)
            strHtml = ("<tr><th width=40% > Percentage </td> <th width=10%>Sale amt </td> <th width=10%>Output tax</td> <th width=10%>Return amt </td> <th width=10%>Input tax</td> <th  width=10%>Total amt</th> <th  width=10%>Total tax </th> </tr>")
            objWriter.Write(strHtml)
            ' Each rate is put into the filter by string concatenation of the DataRow value. The
            ' text that goes into the filter is therefore whatever that value converts to.
            For i = 0 To Dt_taxrates.Rows.Count - 1
                ' These per-rate lookups go through GETVAT_VALUES rather than the
                ' GET_Sum_VAT_VALUES used for the totals. The filter and column arguments have the
                ' same shape in both.
                totalsaleamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TRANSAMT")
                totaltaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TAXAMT")

                totalsalereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TRANSAMT")
                totalsalereturntaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC'and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TAXAMT")

                ' The rate and a literal % make up the row label, for example "Local 5%" when
                ' TAXPERC is 5.
                strHtml = ("<tr><td>Local " & Dt_taxrates.Rows(i)("TAXPERC") & "% <td>" & totalsaleamt_L & " </td> <td>" & totaltaxamt_L & "</td> <td>" & totalsalereturnamt_L & " </td> <td>" & totalsalereturntaxamt_L & "</td>  <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & totaltaxamt_L - totalsalereturntaxamt_L & "</td> </tr>")
                objWriter.Write(strHtml)

                ' The _L variables are reused to hold the CST columns for the same rate. Each is
                ' overwritten before it is written out, so nothing carries over from the local row
                ' or from the previous rate.
                totalsaleamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTAMT")
                totaltaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTTAXAMT")

                totalsalereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTAMT")
                totalsalereturntaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTTAXAMT")
                strHtml = ("<tr><td>CST " & Dt_taxrates.Rows(i)("TAXPERC") & "% <td>" & totalsaleamt_L & " </td> <td>" & totaltaxamt_L & "</td> <td>" & totalsalereturnamt_L & " </td> <td>" & totalsalereturntaxamt_L & "</td> <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & totaltaxamt_L - totalsalereturntaxamt_L & "</td> </tr>")
                objWriter.Write(strHtml)

            Next


            ' These sums cover sales whose rate does not appear anywhere in vat_register, so their
            ' amounts show up in the "Other tax" rows instead of under any rate row. Unlike the
            ' loop, this subquery has no TAXPERC<>0 filter.
            totalsaleamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TRANSAMT) from vat_values where VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totaltaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TAXAMT) from vat_values where  VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalsalereturnamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TRANSAMT) from vat_values where VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalsalereturntaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TAXAMT) from vat_values where  VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)

            ' Only the sale amount cell is formatted to two decimals; the other cells in this row
            ' use default number text.
            strHtml = ("<tr><td width=40%  >Other tax local sales </td> <td> " & Format(totalsaleamt_L, "0.00") & "</td> <td>" & totaltaxamt_L & "</td> <td>" & totalsalereturnamt_L & " </td> <td>" & totalsalereturntaxamt_L & "</td> <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & totaltaxamt_L - totalsalereturntaxamt_L & "</td></tr>")
            objWriter.Write(strHtml)

            ' These are the same unregistered-rate sums as above, read from the CST amount and CST
            ' tax columns.
            totalsaleamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTAMT) from vat_values where VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totaltaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTTAXAMT) from vat_values where  VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalsalereturnamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTAMT) from vat_values where VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalsalereturntaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTTAXAMT) from vat_values where  VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)

            strHtml = ("<tr><td width=40%  >Other tax CST sales </td> <td> " & Format(totalsaleamt_L, "0.00") & "</td> <td>" & totaltaxamt_L & "</td> <td>" & totalsalereturnamt_L & " </td> <td>" & totalsalereturntaxamt_L & "</td> <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & totaltaxamt_L - totalsalereturntaxamt_L & "</td> </tr>")
            objWriter.Write(strHtml)


            ' Zero-rate sales are read by amount only. Their tax cells are written as the literal
            ' NIL instead of a number, and the net column is still amount minus returns.
            totalsaleamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC = 0", "VV_TRANSAMT")
            totalsalereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =0", "VV_TRANSAMT")
            strHtml = ("<tr><td  width=40% >Local excempted sales </td> <td width=10%> " & Format(totalsaleamt_L, "0.00") & "</td> <td width=10%> " & "NIL" & "</td> <td>" & totalsalereturnamt_L & " </td> <td width=10%>NIL</td> <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & "NIL" & "</td> </tr>")
            objWriter.Write(strHtml)
            ' This is the CST counterpart of the zero-rate row, using VV_CSTAMT for both the sales
            ' and the returns.
            totalsaleamt_L = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC = 0", "VV_CSTAMT")
            totalsalereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =0", "VV_CSTAMT")
            strHtml = ("<tr><td  width=40% >CST excempted sales </td> <td width=10%> " & Format(totalsaleamt_L, "0.00") & "</td> <td width=10%> " & "NIL" & "</td> <td>" & totalsalereturnamt_L & " </td> <td width=10%>NIL</td> <td>" & totalsaleamt_L - totalsalereturnamt_L & " </td> <td>" & "NIL" & "</td> </tr>")
            objWriter.Write(strHtml)

            ' These calls re-read the same eight sums as the summary section. They are needed
            ' because the loop and the rows above overwrote the _L variables. With vat_values
            ' unchanged in between, this Total row repeats the summary's sales figures.
            totalsaleamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            totaltaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            totalsalereturnamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            totalsalereturntaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")

            totalsaleamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            totaltaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            totalsalereturnamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            totalsalereturntaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")

            ' In this total row only the sale amount is formatted to two decimals. The remaining
            ' cells add local and CST and use default number text.
            strHtml = ("<tr><th>Total  </th>  <th align='right'>" & Format(totalsaleamt_L + totalsaleamt_CST, "0.00") & " </th> <th>" & (totaltaxamt_L + totaltaxamt_CST) & "</td> <th>" & (totalsalereturnamt_L + totalsalereturnamt_CST) & " </th> <th>" & (totalsalereturntaxamt_L + totalsalereturntaxamt_CST) & "</th> <th>" & (totalsaleamt_L + totalsaleamt_CST - (totalsalereturnamt_L + totalsalereturnamt_CST)) & " </th> <th>" & (totaltaxamt_L + totaltaxamt_CST - (totalsalereturntaxamt_L + totalsalereturntaxamt_CST)) & "</th> </tr>")
            objWriter.Write(strHtml)
            strHtml = ("</table>")
            objWriter.Write(strHtml)

            ' The purchase breakdown mirrors the sales table: rate rows, then unregistered-rate,
            ' zero-rate and total rows.
            Call Header("Local purchase percentage wise", "L", 4)
            ' This query has no TAXPERC<>0 filter, unlike the sales query. A zero rate in
            ' vat_register therefore gets Local 0% and CST 0% rows here, as well as the excempted
            ' purchase rows further down.
            Dt_taxrates = CoMMonVariable.SQLCONN.GetDataTable("select TAXPERC from vat_register", Nothing)
            ' This table is styled with a plain border attribute rather than the bordered-table
            ' class used by the two tables above.
            strHtml = ("<table border=""1"" >")
            objWriter.Write(strHtml)
            strHtml = ("<tr><th width=40% > Percentage </th> <th width=10%>purchase amt </th> <th width=10%>Output tax</th> <th width=10%>Return amt </th> <th width=10%>Input tax</th> <th width=10%>Total amt </th> <th width=10%>Total tax</th> </tr>")
            objWriter.Write(strHtml)

            For i = 0 To Dt_taxrates.Rows.Count - 1
                ' Purchase rows for this rate go through GETVAT_VALUES with the 'P' tag. Purchase
                ' returns for the same rate use the 'PRPC' tag.
                totalpurchaseamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TRANSAMT")
                totalpurchasetaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TAXAMT")

                totalpurchasereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TRANSAMT")
                totalpurchasereturntaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC'and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_TAXAMT")

                ' Cell order matches the sales rate rows: amount, tax, return amount, return tax,
                ' net amount and net tax.
                strHtml = ("<tr><td>Local " & Dt_taxrates.Rows(i)("TAXPERC") & "% <td>" & totalpurchaseamt_L & " </td> <td>" & totalpurchasetaxamt_L & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td>" & totalpurchasereturntaxamt_L & "</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & totalpurchasetaxamt_L - totalpurchasereturntaxamt_L & "</td> </tr>")
                objWriter.Write(strHtml)

                ' As in the sales loop, the local variables are reused for the CST columns of the
                ' same rate before its CST row is written.
                totalpurchaseamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTAMT")
                totalpurchasetaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTTAXAMT")

                totalpurchasereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTAMT")
                totalpurchasereturntaxamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & Dt_taxrates.Rows(i)("TAXPERC") & "", "VV_CSTTAXAMT")
                strHtml = ("<tr><td>CST " & Dt_taxrates.Rows(i)("TAXPERC") & "% <td>" & totalpurchaseamt_L & " </td> <td>" & totalpurchasetaxamt_L & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td>" & totalpurchasereturntaxamt_L & "</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & totalpurchasetaxamt_L - totalpurchasereturntaxamt_L & "</td> </tr>")
                objWriter.Write(strHtml)

            Next
            ' These are purchases and purchase returns whose rate is missing from vat_register.
            ' None of this row's cells is formatted, so all of them use default number text.
            totalpurchaseamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TRANSAMT) from vat_values where VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasetaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TAXAMT) from vat_values where  VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasereturnamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TRANSAMT) from vat_values where VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasereturntaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_TAXAMT) from vat_values where  VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)

            strHtml = ("<tr><td width=40%  >Other tax local purchase </td> <td> " & totalpurchaseamt_L & "</td> <td>" & totalpurchasetaxamt_L & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td>" & totalpurchasereturntaxamt_L & "</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & totalpurchasetaxamt_L - totalpurchasereturntaxamt_L & "</td> </tr>")
            objWriter.Write(strHtml)

            ' This is the CST counterpart of the unregistered-rate purchase row, summing VV_CSTAMT
            ' and VV_CSTTAXAMT.
            totalpurchaseamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTAMT) from vat_values where VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasetaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTTAXAMT) from vat_values where  VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasereturnamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTAMT) from vat_values where VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)
            totalpurchasereturntaxamt_L = CoMMonVariable.SQLCONN.GetValueFromTbl("select sum(VV_CSTTAXAMT) from vat_values where  VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register)", True, Nothing, 30)

            strHtml = ("<tr><td width=40%  >Other tax CST purchase </td> <td> " & totalpurchaseamt_L & "</td> <td>" & totalpurchasetaxamt_L & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td>" & totalpurchasereturntaxamt_L & "</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & totalpurchasetaxamt_L - totalpurchasereturntaxamt_L & "</td>  </tr>")
            objWriter.Write(strHtml)

            ' Zero-rate purchases are reported by amount only, with NIL in the tax, return tax and
            ' net tax cells.
            totalpurchaseamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC = 0", "VV_TRANSAMT")
            totalpurchasereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =0", "VV_TRANSAMT")
            strHtml = ("<tr><td  width=40% >Local excempted purchase </td> <td width=10%> " & totalpurchaseamt_L & "</td> <td width=10%> " & "NIL" & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td width=10%>NIL</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & "NIL" & "</td> </tr>")
            objWriter.Write(strHtml)
            'CST
            totalpurchaseamt_L = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC = 0", "VV_CSTAMT")
            totalpurchasereturnamt_L = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =0", "VV_CSTAMT")
            strHtml = ("<tr><td  width=40% >CST excempted purchase </td> <td width=10%> " & totalpurchaseamt_L & "</td> <td width=10%> " & "NIL" & "</td> <td>" & totalpurchasereturnamt_L & " </td> <td width=10%>NIL</td> <td>" & totalpurchaseamt_L - totalpurchasereturnamt_L & " </td> <td>" & "NIL" & "</td> </tr>")
            objWriter.Write(strHtml)

            ' The purchase totals are re-read because the variables were overwritten by the rows
            ' above. The figures match the summary's purchase row as long as vat_values has not
            ' changed.
            totalpurchaseamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            totalpurchasetaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            totalpurchasereturnamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            totalpurchasereturntaxamt_L = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")

            totalpurchaseamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            totalpurchasetaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            totalpurchasereturnamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            totalpurchasereturntaxamt_CST = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            ' Each cell adds local and CST. The net cells subtract purchase returns from
            ' purchases, the same way as the summary's purchase row.
            strHtml = ("<tr><th>Total  </th>  <th>" & (totalpurchaseamt_L + totalpurchaseamt_CST) & " </th> <th>" & (totalpurchasetaxamt_L + totalpurchasetaxamt_CST) & "</th> <th>" & (totalpurchasereturnamt_L + totalpurchasereturnamt_CST) & " </th> <th>" & (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST) & "</th> <th>" & (totalpurchaseamt_L + totalpurchaseamt_CST - (totalpurchasereturnamt_L + totalpurchasereturnamt_CST)) & " </th> <th>" & (totalpurchasetaxamt_L + totalpurchasetaxamt_CST - (totalpurchasereturntaxamt_L + totalpurchasereturntaxamt_CST)) & "</th> </tr>")
            objWriter.Write(strHtml)
            strHtml = ("</table>")
            objWriter.Write(strHtml)

            ' The html and body elements opened at the start are closed only here, so a run that
            ' stops early leaves a document without its closing tags.
            strHtml = ("</body> </html> ")
            objWriter.Write(strHtml)

            ' StreamWriter buffers its output. Closing it flushes the remaining HTML to disk and
            ' releases the file so it can be opened or deleted on the next run.
            objWriter.Close()
        Catch ex As Exception
            ' Errors are logged and then swallowed, so the caller sees no exception. A failure
            ' part way through can leave a partly written VatSummary.html behind; it is closed here.
            If objWriter IsNot Nothing Then objWriter.Close()
            ' Only the exception message goes to the log, tagged with the form and method names.
            ' The full exception object is not passed on.
            ErrorHandler.WriteErrorLog(ex.Message, True, "frmMain", "createVatsummary", False, "")
        End Try

    End Sub
End Class
