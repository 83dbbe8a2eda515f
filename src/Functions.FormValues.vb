Imports System.IO


Partial Public Class Functions
    ''' <summary>
    ''' Clears VAT_VALUES, refills it for dtpFrom..dtpTo through the Get* routines, then writes
    ''' FormValues.xml under a FORM200 root. The file holds the company header, then the per-rate,
    ''' other-rate, exempt and MRP tags, then the retail figure, totals and tax-free figures. Every
    ''' date filter includes both ends of the range.
    ''' </summary>
    Sub DynamicGroupValuesToForm(ByVal dtpFrom As Date, ByVal dtpTo As Date, Optional ByVal sMode As String = "PRINTER", Optional ByVal MYform_lblStatus As Label = Nothing)

        ' VATGroupType holds the element name used for both the opening and the closing tag of
        ' each figure. Every write sets it just before use, so a tag never picks up a name left
        ' over from an earlier write. If the assignment is left out when a new figure is added,
        ' that figure is written under the previous tag's name.
        Dim VATGroupType As String
        Dim dPurAmt, dTotCalAmt, dTaxPerc, dSlsAmt, dSlsTaxAmt, dSurAmt, dTaxableAmt, dPrhsExemupted, dTotPurAmt, dTotPrhsRetAmt, dTotPrsTaxAmt, dPrsSurAmt, dPrhsTaxableAmt As Double
        Dim sTaxName As String
        Dim i, j As Integer
        Dim dInvTot As Double
        Dim dPCTaxPerc As Double
        ' dTotRetAmt is given no value in this method, so it keeps VB's default of 0 for a local
        ' Double. RETAILSR is therefore written as 0.00 on every run.
        Dim dTotRetAmt, dTotRetTaxAmt, dRetSurTaxAmt, dPrhsRetExemupted, dPrhsRetTaxableAmt, dTotPrhsRetSurAmt As Double
        Dim sInvno As String
        Dim StrLST_ExemptTax As String
        ' StrLST_ExemptTax_PC starts empty so the per-rate loop can append to it. Each pass adds
        ' that rate's PRPC discount and a semicolon, so discounts of 12.5 and 0 over two rates
        ' leave "12.5;0;". The number-to-text step uses the current culture.
        Dim StrLST_ExemptTax_PC As String = ""
        Dim sInvno_List As String
        Dim sInvno_List_PC As String
        Dim StrminusLST_ExemptTax_PC As String
        ' dPurRetInterSt is the scratch value for every return-side figure below, whether from
        ' PRPC, SRBC, PRPCMRP or SRBCMRP rows. dTotCalAmt plays the same part for the matching P,
        ' S, PMRP or SMRP figure. Both are overwritten before each write, so neither carries a
        ' value from one tag to the next.
        Dim dPrsUntaxableAmt, dPurInterSt, dExcemptInterSt, dTaxbleInterSt, dDescAmt, dPurRetInterSt, dPrsRetUntaxableAmt, dExcemptRetInterSt, dTaxbleRetInterSt, dPrhsRetDesAmt, dPrhsUntaxableAmt, dSlsUnTaxableAmt, dSlsExemptedAmt, dSlsRetUnTaxableAmt, dSlsRetExemptedAmt, dSlsDescAmt, dSlsTaxableAmt, dSlsRetDescAmt, dSlsRetTaxableAmt As Double
        ' dCarryFwd and dCarryFwdCess are read later but given no value in this method, so they
        ' hold 0. SpellNumber receives 0, and CARRYFWD and CARRYFWDCESS are written as 0.00.
        Dim dCarryFwd, dCarryFwdCess As Double
        Dim sRecType As String
        Dim sKeyID As String
        ' iMonth and iYear first receive the month before dtpFrom's month. iYear is then set again
        ' from dtpFrom's own year before any header tag is written, so the header never shows the
        ' stepped-back year.
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim dPurchaseTaxAmt As Double
        Dim dPurchaseRetTaxAmt As Double
        Dim dvatvalue As Double
        Dim dPurchaseRetSurAmt As Double
        Dim dValue As Double
        Dim sStateName As String = ""
        Dim sSearchID As String
        Dim sInvnoRet_List As String
        ' sS receives the words SpellNumber returns and is written as the AMTINWORDS element.
        Dim sS As String
        ' sw starts as Nothing so the Catch can tell whether a writer was ever opened. An
        ' exception thrown before the writer exists skips the Close in the Catch.
        Dim sw As StreamWriter = Nothing

        Try

            ' Every figure written below is read back from VAT_VALUES, so the table is emptied
            ' before the Get* calls run. Without this delete, rows left from an earlier run would
            ' still be counted in the totals.
            SQLCONN.ExecuteQry("delete from vat_values ", True, Nothing, 30000)
            ' Value is raised by one at seven points in this method, so pbMain's Maximum must
            ' leave room for all of them. Setting Value above Maximum throws
            ' ArgumentOutOfRangeException, which the Catch logs, and that ends the run.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            ' DoEvents lets the progress bar repaint during the long queries. It also dispatches
            ' pending clicks and keystrokes, so frmMain's handlers can run in the middle of this
            ' method.
            My.Application.DoEvents()

            'purchase dtl
            GetTotalPurchaseTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            ' Each of the four Get* routines is called twice over the same formatted range, first
            ' with False and then with True. All eight calls finish before VAT_VALUES is read at
            ' 198.
            GetTotalPurchaseTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)

            'ret dtl
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ' Purchase-return rows come next. Format with dteFormat turns each Date into the text
            ' form these routines take. Both strings are rebuilt for every call rather than kept
            ' in a variable.
            GetPrhsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetPrhsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)


            'sales ret tax
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()


            ' On the sales side, returns are gathered before sales. On the purchase side,
            ' purchases come before returns.
            GetSlsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetSlsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)

            'sales dtl
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ' This pair is the last Get* work. After it nothing else writes to VAT_VALUES, and
            ' every later read of that table sees the same contents. The header, retail,
            ' interstate and tax-free figures are the only amounts read from other tables or
            ' views.
            GetTotalSalesTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetTotalSalesTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)
            ' The fifth progress step marks the end of the gathering stage, before any output file
            ' is touched.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()


            ' The file name is fixed and sits in the application folder, so each run replaces the
            ' FormValues.xml left by the previous one.
            Dim strVATFileTextPath As String = apppath & "\FormValues.xml"
            ' If another program holds FormValues.xml open, Delete throws. The Catch then logs the
            ' message while sw is still Nothing, so no new file is created and the old one stays
            ' in place.
            If File.Exists(strVATFileTextPath) Then
                '  Delete the file if it exists.
                File.Delete(strVATFileTextPath)
            End If

            ' StreamWriter with only a path writes UTF-8 without a byte-order mark. Its output is
            ' buffered, so the file on disk is complete only after Close at 941.
            sw = New StreamWriter(strVATFileTextPath)
            sw.Write("")
            ' FromDate and ToDate are Objects holding strings. Only the non-TAMILNADU FROMDATE and
            ' TODATE elements use them.
            Dim FromDate As Object
            Dim ToDate As Object

            ' The pattern gives a two-digit day, a two-digit month and a four-digit year. Unlike
            ' the dd/MM/yy slices further down, it does not rely on the length of the culture's
            ' date separator.
            FromDate = Format(dtpFrom, "dd-MM-yyyy")
            ToDate = Format(dtpTo, "dd-MM-yyyy")


            ' Compcondition is appended verbatim to the end of the retail-sales SQL. Whatever text
            ' it holds becomes part of that WHERE clause.
            Dim Compcondition As String

            ' Compid filtering applies only when PRODUCTCODE is 5, and only the retail-sales query
            ' at 755 uses it. The VAT_VALUES reads and the tax-free queries are not filtered by
            ' company here.
            If PRODUCTCODE = 5 Then
                ' The company code is spliced in without quotes here, so code 3 gives " And Compid
                ' = 3". The COMPANYMAST and MED_COMPANY lookups below put the same code inside
                ' quotes.
                Compcondition = " And Compid = " & iglbCompCode & ""
            Else
                Compcondition = ""
            End If

            ' Which company table supplies the header depends on PRODUCTCODE. For codes 1 and 6
            ' every matching row is copied in turn, so the last row wins. If no row matches, the
            ' shop globals keep whatever they held before. Code 5 sets only the name, code 7 only
            ' blanks fax and email, and any other code changes none of them.
            If PRODUCTCODE = 1 Then
                ' COMPANYMAST is matched on cmpcode, with the company code quoted. SELECT *
                ' returns every column, but the loop reads only GIRNO, CNAME, STREET, Address,
                ' Place, PHONE, Pin and EMAIL.
                Dim DT_CMP As DataTable = SQLCONN.GetDataTable("SELECT * From COMPANYMAST where cmpcode = '" & iglbCompCode & "'", Nothing)
                For i = 0 To DT_CMP.Rows.Count - 1
                    ' Backslashes and forward slashes are stripped from the TIN before it is
                    ' written. Replace takes a String, so a NULL GIRNO fails the conversion and
                    ' ends the run through the Catch.
                    strVATTIN = Replace(Replace(DT_CMP.Rows(i)("GIRNO"), "\", ""), "/", "")
                    ' Code 1 never assigns strShopFAX, so its FAXNO element carries whatever value
                    ' the shared fax variable held before this run.
                    strshopname = DT_CMP.Rows(i)("CNAME")
                    strshopaddr1 = DT_CMP.Rows(i)("STREET")
                    strshopaddr2 = DT_CMP.Rows(i)("Address")
                    strshopaddr3 = DT_CMP.Rows(i)("Place")
                    strshoptel = DT_CMP.Rows(i)("PHONE")
                    strshopPin = DT_CMP.Rows(i)("Pin")
                    strshopEmail = DT_CMP.Rows(i)("EMAIL")
                Next

            ElseIf PRODUCTCODE = 5 Then
                ' MED_COMPANY is matched on mc_id, with the company code quoted. Compcondition
                ' compares this same code against Compid in the retail query.
                strshopname = SQLCONN.GetValueFromTbl("SELECT mc_name From MED_COMPANY where mc_id = '" & iglbCompCode & "'", True, Nothing, 30)

            ElseIf PRODUCTCODE = 6 Then
                ' Only vattinno and faxno are wrapped in isnull here, so only those two come back
                ' as empty strings when the column is NULL. CompanyCode is compared with the
                ' unquoted company code.
                Dim DT_CMP As DataTable = SQLCONN.GetDataTable("select companyname,address1,address2,city,isnull(vattinno,'') vattinno,telephone,isnull(faxno,'') faxno,pincode from acccompanymaster where CompanyCode =" & iglbCompCode & " order by companycode", Nothing)
                For i = 0 To DT_CMP.Rows.Count - 1
                    strshopname = DT_CMP.Rows(i)("companyname")
                    strshopaddr1 = DT_CMP.Rows(i)("address1")
                    strshopaddr2 = DT_CMP.Rows(i)("address2")
                    strshopaddr3 = DT_CMP.Rows(i)("city")
                    strshoptel = DT_CMP.Rows(i)("telephone")
                    strShopFAX = DT_CMP.Rows(i)("faxno")
                    ' Same stripping as for GIRNO; a NULL vattinno or faxno reads as empty.
                    strVATTIN = Replace(Replace(DT_CMP.Rows(i)("vattinno"), "\", ""), "/", "")
                    strshopPin = DT_CMP.Rows(i)("pincode")
                Next
            ElseIf PRODUCTCODE = 7 Then
                strShopFAX = ""
                strshopEmail = ""
            End If

            ' Only PRODUCTCODE 1 computes interstate purchases. Both ends of the range are
            ' inclusive, and isnull on each sum turns an empty match into 0.
            If PRODUCTCODE = 1 Then
                ' area = '1' compares against the text '1'. The exempt and taxable interstate sums
                ' are added inside the query, so 200.00 and 300.00 come back as one value, 500.00.
                ' Any other product code leaves dPurInterSt at its default.
                dPurInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(ExcemptInterSt),0)+ isnull(sum(TaxbleInterSt),0) AS InnerPurAmt FROM QryVatPurBase AS a WHERE a.pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and a.pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & " AND a.area='1'", True, Nothing, 30)
            End If

            ' This steps back one month from dtpFrom, wrapping January to December of the year
            ' before. A start in month 1 of year Y gives month 12 of year Y-1, and a start in
            ' month 5 gives month 4 of year Y.
            If DateAndTime.Month(dtpFrom) = 1 Then
                iMonth = 12
                iYear = DateAndTime.Year(dtpFrom) - 1
            Else
                iMonth = DateAndTime.Month(dtpFrom) - 1
                iYear = DateAndTime.Year(dtpFrom)
            End If

            ' SpellNumber is called before any tag is written. Its text is used only as the
            ' AMTINWORDS element.
            sS = SpellNumber(dCarryFwd)

            ' YEAR, MONTH, YEAR_MONTH and TRANYEAR all derive from dtpFrom alone, so a range
            ' ending in a later month or year is still labelled by its first month. TRANYEAR is
            ' that year and the next: a start year Y always gives "Y-Y+1", whatever the month.
            iYear = DateAndTime.Year(dtpFrom)
            ' MonthName returns the full month name in the current culture, so the MONTH text
            ' depends on the machine's language settings.
            sMonth = DateAndTime.MonthName(dtpFrom.Month)
            sTaxName = ""
            sInvno_List_PC = ""
            sInvno_List = ""
            sInvno = ""
            sInvno_List_PC = ""
            sRecType = ""
            sKeyID = ""
            sSearchID = ""
            sStateName = ""

            ' Free-text fields are wrapped in CDATASTART and CDATAEND. Everything else, including
            ' FAXNO, PHONENO, PIN, TaxPeriod and ReturnType, is written raw with no escaping.
            ' Those values must contain no "<" or "&" for the file to stay well-formed XML.
            sw.Write("<FORM200>" & vbNewLine)
            ' strVATTIN is set in this method only for PRODUCTCODE 1 and 6. Under any other code,
            ' TIN carries whatever the shared variable already held.
            sw.Write("<TIN>" & CDATASTART & strVATTIN & CDATAEND & "</TIN>" & vbNewLine)
            ' DATE records when the file was generated, not any date inside the period.
            sw.Write("<DATE>" & Format(Now, "dd/MM/yy") & "</DATE>" & vbNewLine)
            sw.Write("<MONTH>" & sMonth & "</MONTH>" & vbNewLine)
            ' YEAR is the integer year converted straight to text, so it is written as plain
            ' digits with no grouping separator.
            sw.Write("<YEAR>" & iYear & "</YEAR>" & vbNewLine)
            ' YEAR_MONTH is the year, a space and the culture's month name, wrapped in CDATA so
            ' that any character in the month name is kept as written.
            sw.Write("<YEAR_MONTH>" & CDATASTART & iYear & " " & sMonth & CDATAEND & "</YEAR_MONTH>" & vbNewLine)
            ' In VB, & binds more loosely than +, so iYear + 1 is added as a number before the
            ' text is joined. Without that order the two years would not be separated by a single
            ' dash.
            sw.Write("<TRANYEAR>" & iYear & "-" & iYear + 1 & "</TRANYEAR>" & vbNewLine)
            ' In a .NET custom date format, "/" stands for the current culture's date separator,
            ' so these slices assume that separator is one character long. Characters 1-2 give the
            ' day, 4-5 the month, and 7 onward the two-digit year.
            sw.Write("<FROMDD>" & Left(Format(dtpFrom, "dd/MM/yy"), 2) & "</FROMDD>" & vbNewLine)
            ' Mid counts from 1, so starting at 4 skips the two day digits and the one-character
            ' separator, then takes the two month digits.
            sw.Write("<FROMMM>" & Mid(Format(dtpFrom, "dd/MM/yy"), 4, 2) & "</FROMMM>" & vbNewLine)
            ' Mid with no length returns the rest of the string. FROMYY is the two-digit year
            ' because dd/MM/yy ends with the yy part.
            sw.Write("<FROMYY>" & Mid(Format(dtpFrom, "dd/MM/yy"), 7) & "</FROMYY>" & vbNewLine)
            ' The three TO elements slice dtpTo at the same positions as the FROM elements slice
            ' dtpFrom, so both ends share the separator assumption.
            sw.Write("<TODD>" & Left(Format(dtpTo, "dd/MM/yy"), 2) & "</TODD>" & vbNewLine)
            sw.Write("<TOMM>" & Mid(Format(dtpTo, "dd/MM/yy"), 4, 2) & "</TOMM>" & vbNewLine)
            sw.Write("<TOYY>" & Mid(Format(dtpTo, "dd/MM/yy"), 7) & "</TOYY>" & vbNewLine)

            ' TAMILNADU gets a four-digit year joined by the culture's date separator. All other
            ' states get the strings built at 88, whose dashes are literal.
            If sState = "TAMILNADU" Then
                sw.Write("<FROMDATE>" & Format(dtpFrom, "dd/MM/yyyy") & "</FROMDATE>" & vbNewLine)
                sw.Write("<TODATE>" & Format(dtpTo, "dd/MM/yyyy") & "</TODATE>" & vbNewLine)
            Else
                sw.Write("<FROMDATE>" & FromDate & "</FROMDATE>" & vbNewLine)
                sw.Write("<TODATE>" & ToDate & "</TODATE>" & vbNewLine)
            End If

            sw.Write("<SHOPNAME>" & CDATASTART & strshopname & CDATAEND & "</SHOPNAME>" & vbNewLine)

            sw.Write("<SHOPADDR1>" & CDATASTART & strshopaddr1 & CDATAEND & "</SHOPADDR1>" & vbNewLine)

            sw.Write("<SHOPADDR2>" & CDATASTART & strshopaddr2 & CDATAEND & "</SHOPADDR2>" & vbNewLine)

            sw.Write("<SHOPADDR3>" & CDATASTART & strshopaddr3 & CDATAEND & "</SHOPADDR3>" & vbNewLine)
            sw.Write("<FAXNO>" & strShopFAX & "</FAXNO>" & vbNewLine)
            sw.Write("<PHONENO>" & strshoptel & "</PHONENO>" & vbNewLine)
            sw.Write("<PIN>" & strshopPin & "</PIN>" & vbNewLine)
            sw.Write("<EMAIL>" & CDATASTART & strshopEmail & CDATAEND & "</EMAIL>" & vbNewLine)
            ' "#0.00" always keeps at least one digit before the point and exactly two after it.
            ' So 0 prints as 0.00, 0.5 as 0.50, and 1234.567 as 1234.57.
            sw.Write("<CARRYFWD>" & Format(dCarryFwd, "#0.00") & "</CARRYFWD>" & vbNewLine)
            sw.Write("<CARRYFWDCESS>" & Format(dCarryFwdCess, "#0.00") & "</CARRYFWDCESS>" & vbNewLine)
            ' TaxPeriod and TypeofReturn are not assigned in this method. They are written as they
            ' stand, with no CDATA wrapper.
            sw.Write("<TaxPeriod>" & TaxPeriod & "</TaxPeriod>" & vbNewLine)
            sw.Write("<ReturnType>" & TypeofReturn & "</ReturnType>" & vbNewLine)
            ' sInvnoRet_List is declared with no value and is not assigned in this method, so it
            ' is Nothing. VB's & treats Nothing as an empty string, so LVO is written as an empty
            ' element.
            sw.Write("<LVO>" & sInvnoRet_List & "</LVO>" & vbNewLine)
            ' AMTINWORDS is not wrapped in CDATA, so the words must contain no "<" or "&" for the
            ' file to stay well-formed.
            sw.Write("<AMTINWORDS>" & sS & "</AMTINWORDS>" & vbNewLine)
            ' DT_vat_value is loaded only after the clear and the Get* calls. Loading it earlier
            ' would capture VAT_VALUES as it stood before those calls ran.
            DT_vat_value = SQLCONN.GetDataTable(" SELECT * FROM VAT_VALUES", Nothing)
            ' The per-rate tag set follows whatever distinct rates VAT_REGISTER holds when this
            ' runs. Each rate's text is spliced into the tag names and, unquoted, into the
            ' VAT_VALUES filters. A rate of 5 gives TaxPercent5, D5PURAMT, CSTPUR5 and so on, so
            ' adding or removing a register rate adds or removes a whole block of tags. An empty
            ' register writes no per-rate tags and sends every non-zero rate to the OTHER group.
            Dim VATTaxDatatable As DataTable = SQLCONN.GetDataTable("select distinct TaxPerc from VAT_REGISTER", Nothing)
            ' TaxPercentRow holds the boxed TaxPerc value of the current row. It is turned into
            ' text each time it is joined into a tag name, a label or a filter. A rate of 12.5
            ' gives TaxPercent12.5 and D12.5PURAMT; XML names accept a dot after the first
            ' character.
            Dim TaxPercentRow As Object
            My.Application.DoEvents()

            ' Each pass writes a fixed block: the rate label, 16 D-prefixed purchase and sales
            ' tags, 16 CST and WO tags, then 12 MRP tags. That is 45 elements per rate, so a
            ' register holding two rates adds 90 elements.
            For i = 0 To VATTaxDatatable.Rows.Count - 1
                My.Application.DoEvents()
                TaxPercentRow = VATTaxDatatable.Rows(i)("TaxPerc")
                ' The label element holds the rate followed by a percent sign, so rate 5 is
                ' written as <TaxPercent5>5%</TaxPercent5>.
                sw.Write("<TaxPercent" & TaxPercentRow & ">" & TaxPercentRow & "%" & "</TaxPercent" & TaxPercentRow & ">" & vbNewLine)
                ' Each GETVAT_VALUES call passes a filter on VV_TAG and VV_TAX_PERC, plus the name
                ' of the column to read. The rate text is joined without quotes, so VV_TAX_PERC is
                ' compared with it as a number.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow & "", "VV_TRANSAMT"))
                ' Format rounds to two places and the string is converted back into the Double, so
                ' the written value is already rounded. For example, 1234.567 becomes "1234.57"
                ' and then 1234.57. Zero prints as "0.00", negatives keep a leading minus, and no
                ' thousands separator is added. Both conversions use the current culture, so the
                ' round trip also holds where the decimal separator is a comma, and the file then
                ' carries that separator.
                dvatvalue = Format(dTotCalAmt, "#0.00")
                ' The tag name puts the rate between "D" and the figure name, so a rate of 5
                ' yields D5PURAMT.
                VATGroupType = "D" & TaxPercentRow & "PURAMT"
                ' The figure is formatted again on output. It was already rounded, so this second
                ' Format only fixes the two-decimal text: 1234.5 is written as 1234.50.
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' Each purchase figure is followed at once by its PRPC counterpart. The P and PRPC
                ' tags therefore alternate in the file: amount, then tax, then surcharge.
                dPurRetInterSt = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & TaxPercentRow, "VV_TRANSAMT")
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURRETAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT")
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURRETTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' VV_SURAMT feeds the PURSUR and PURRETSUR pair, the surcharge on the purchase
                ' rows and the PRPC rows.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_SURAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURSUR"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_SURAMT")
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURRETSUR"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' Both discount reads complete before anything is written, because the single
                ' PURDISCAMT tag needs the P and PRPC values together.
                dTotCalAmt = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_DISCAMT")
                dPurRetInterSt = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_DISCAMT")
                StrLST_ExemptTax_PC = StrLST_ExemptTax_PC & dPurRetInterSt & ";"
                ' Purchase discount for a rate is the 'P' discount plus the 'PRPC' discount as a
                ' single figure. This loop writes no separate purchase-return discount tag.
                dvatvalue = Format(dTotCalAmt + dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "PURDISCAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' Sales figures follow the same amount, tax and surcharge order as the purchase
                ' side, with S rows in place of P and SRBC rows in place of PRPC.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSRETAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSRETTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_SURAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSSUR"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_SURAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSRETSUR"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_DISCAMT"))
                ' The SRBC discount used for SLSDISCAMT is read with a direct SELECT of
                ' VV_DISCAMT, not through GETVAT_VALUES. The query has no sum or isnull around the
                ' column.
                dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT VV_DISCAMT FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, True, Nothing, 30)
                ' SLSDISCAMT adds the 'SRBC' discount to the 'S' discount. The lines below then
                ' write the same 'SRBC' discount alone as SLSRETDISCAMT, so it appears in both
                ' tags.
                dvatvalue = Format(dTotCalAmt + dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSDISCAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_DISCAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSRETDISCAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurchaseTaxAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_INCTAXAMT"))
                dPurchaseRetTaxAmt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_INCTAXAMT"))
                ' SLSINCTAX is the sum of the 'S' and 'SRBC' inclusive-tax amounts. Both values
                ' come from sales-side rows.
                dvatvalue = Format(dPurchaseTaxAmt + dPurchaseRetTaxAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "SLSINCTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' From here on the rate goes at the end of the tag name (CSTPUR5 rather than
                ' D5...). Sales-side VV_WOAMT and VV_WOTAXAMT are written under the CSTPURSAL...
                ' names, not the WO... names. Renaming any tag changes what a reader of this file
                ' finds.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTPUR" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' The CST purchase-return figures read VV_CSTAMT and VV_CSTTAXAMT from the PRPC
                ' rows at the same rate as the P rows above.
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & TaxPercentRow, "VV_CSTAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTPURRET" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTTAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTPURTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTTAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTPURRETTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' On the purchase side, VV_WOAMT and VV_WOTAXAMT are written under WO... names,
                ' with the rate as a suffix, as in WOPUR5 and WOPURRETTAX5.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "WOPUR" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & TaxPercentRow, "VV_WOAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "WOPURRET" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOTAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "WOPURTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOTAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "WOPURRETTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' The CST sales tags mirror the CST purchase tags, reading S and SRBC rows in
                ' place of P and PRPC.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTSAL" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTSALRET" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTTAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTSALTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_CSTTAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTSALRETTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTPURSAL" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTPURSALRET" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOTAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "CSTPURSALTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_WOTAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "CSTPURSALRETTAX" & TaxPercentRow
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)


                'pc
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                ' The MRP purchase and sales tags read the PMRP, PRPCMRP, SMRP and SRBCMRP rows,
                ' keeping them apart from the ordinary P, PRPC, S and SRBC figures above.
                VATGroupType = "D" & TaxPercentRow & "MRPPURAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC =" & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPPURRETAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES(" VV_TAG = 'PMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPPURTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPPURRETTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPSLSAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TRANSAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPSLSRETAMT"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPSLSTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = " & TaxPercentRow, "VV_TAXAMT"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPSLSRETTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                ' MRPVAL and MRPTAX come from the VV_MRPVAL and VV_MRPTAX columns of the ordinary
                ' 'S' and 'SRBC' rows, not from the SMRP and SRBCMRP rows.
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_MRPVAL"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPVAL"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_MRPVAL"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPRETVAL"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dTotCalAmt = (GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & TaxPercentRow, "VV_MRPTAX"))
                dvatvalue = Format(dTotCalAmt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
                dPurRetInterSt = (GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & TaxPercentRow, "VV_MRPTAX"))
                dvatvalue = Format(dPurRetInterSt, "#0.00")
                VATGroupType = "D" & TaxPercentRow & "MRPRETTAX"
                sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            Next
            ' The sixth progress step follows the per-rate loop. It runs once, however many rates
            ' the register holds.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1

            ' This OTHER TAX% label is written twice, here and again before the MRP other-rate
            ' figures. The file therefore holds two OtherTaxPercent elements with identical text.
            sw.Write("<OtherTaxPercent>OTHER TAX%</OtherTaxPercent>" & vbNewLine)
            ' Rows reach the OTHER tags only when their rate is non-zero and not listed in
            ' VAT_REGISTER. Each row therefore falls into one of three groups: register rates in
            ' the loop above, these other rates, or rate 0 in the exempt block. If 0 is itself a
            ' register rate, zero-rate rows are written both under the D0... tags and under the
            ' EXEMPT tags. If VAT_REGISTER holds a NULL TaxPerc, NOT IN gives unknown for every
            ' row and all OTHER figures come out as 0.00. Rows whose VV_TAX_PERC is NULL fall into
            ' none of the three groups.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            ' GetValueFromTbl's result is stored in a Double and then passes through the same
            ' two-decimal Format round trip used in the loop.
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' Every OTHER query runs the NOT IN subquery against vat_register again, so it uses
            ' the register as it stands at that moment.
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERPURSUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERPURRETSUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            ' dPCTaxPerc holds the PRPC other-rate discount here, so that the two discounts can be
            ' added before the single OTHERDISCAMT write.
            dPCTaxPerc = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            ' As in the per-rate loop, the OTHER purchase discount merges the 'P' and 'PRPC'
            ' discounts into one figure.
            dvatvalue = Format(dTotCalAmt + dPCTaxPerc, "#0.00")
            VATGroupType = "OTHERDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' The other-rate sales figures follow the same S-then-SRBC order for each column as
            ' the per-rate loop.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERSLSAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERSLSRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERSLSTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERSLSRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERSLSSUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERSLSRETSUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' OTHERSLSINCTAX adds the S and SRBC inclusive-tax sums before rounding, so values of
            ' 10.004 and 5.004 give 15.008, written as 15.01.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt + dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERSLSINCTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dPCTaxPerc = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            ' OTHERSLSDISCAMT merges the 'S' and 'SRBC' discounts. The 'SRBC' part is then written
            ' again on its own as OTHERSLSRETDISCAMT.
            dvatvalue = Format(dTotCalAmt + dPCTaxPerc, "#0.00")
            VATGroupType = "OTHERSLSDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' The SRBC other-rate discount is queried again here, and the result is written alone
            ' as OTHERSLSRETDISCAMT.
            dPCTaxPerc = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPCTaxPerc, "#0.00")
            VATGroupType = "OTHERSLSRETDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' The OTHER CST and WO tags mirror the per-rate CST and WO tags, with OTHER as a
            ' prefix in place of the rate suffix.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTPUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERCSTPURRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERCSTPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERWOPUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERWOPURRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERWOPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERWOPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTSAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERCSTSALRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTSALTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERCSTSALRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' Sales-side VV_WOAMT for other rates is written under the OTHERCSTPURSAL name,
            ' matching the CSTPURSAL naming used in the loop.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTPURSAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERCSTPURSALRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERCSTPURSALTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            ' This tag is spelled OTHERCSTSALPURRETTAX, with SAL before PUR, unlike the loop's
            ' CSTPURSALRETTAX. A reader of the file must look for this exact spelling.
            VATGroupType = "OTHERCSTSALPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            'pc
            sw.Write("<OtherTaxPercent>OTHER TAX%</OtherTaxPercent>" & vbNewLine)
            ' Same other-rate filter as above, applied to the MRP rows.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPOTHERPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPOTHERPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPOTHERPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPOTHERPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPOTHERSLSAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPOTHERSLSRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPOTHERSLSTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPOTHERSLSRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' As in the loop, the other-rate MRPVAL and MRPTAX figures read the VV_MRPVAL and
            ' VV_MRPTAX columns of the S and SRBC rows, not of the SMRP and SRBCMRP rows.
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_MRPVAL),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERMRPVAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_MRPVAL),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERMRPRETVAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_MRPTAX),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "OTHERMRPTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_MRPTAX),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", True, Nothing, 30)
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "OTHERMRPRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)


            ' The exempt block is labelled with the literal text NT.
            sw.Write("<ExemptTaxPercent>NT</ExemptTaxPercent>" & vbNewLine)
            ' Exempt figures cover rows whose rate is exactly 0. They are separate from the
            ' per-rate loop unless 0 is also a VAT_REGISTER rate.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_DISCAMT")
            ' The PRPC exempt discount is read with its own isnull-wrapped sum query so that it
            ' can be added to the P discount before the single EXEMPTPURDISCAMT write.
            dPCTaxPerc = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", True, Nothing, 30)
            ' EXEMPTPURDISCAMT merges the 'P' and 'PRPC' discounts, as the per-rate and OTHER
            ' purchase discounts do.
            dvatvalue = Format(dTotCalAmt + dPCTaxPerc, "#0.00")
            VATGroupType = "EXEMPTPURDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' The exempt sales figures follow the same S-then-SRBC order as the per-rate and
            ' other-rate blocks.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTSLSAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTSLSRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTSLSTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTSLSRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_INCTAXAMT")
            dPurRetInterSt = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC =0", True, Nothing, 30)
            ' EXEMPTSLSINCTAX adds the sales and sales-return inclusive-tax amounts at rate 0.
            dvatvalue = Format(dTotCalAmt + dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTSLSINCTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_DISCAMT")
            dPCTaxPerc = SQLCONN.GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC =0", True, Nothing, 30)
            ' The 'SRBC' discount counted here is written again on its own as EXEMPTSLSRETDISCAMT.
            dvatvalue = Format(dTotCalAmt + dPCTaxPerc, "#0.00")
            VATGroupType = "EXEMPTSLSDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_DISCAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTSLSRETDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' dPurInterSt is set only for PRODUCTCODE 1, so for every other product code this is
            ' written as 0.00.
            sw.Write("<INTERSTATPUR>" & Format(dPurInterSt, "#0.00") & "</INTERSTATPUR>" & vbNewLine)

            ' The exempt CST purchase tags read VV_CSTAMT and VV_CSTTAXAMT from the P and PRPC
            ' rows at rate 0.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTPUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTPURRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_CSTTAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_CSTTAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' The exempt WO purchase tags read VV_WOAMT and VV_WOTAXAMT from the P and PRPC rows
            ' at rate 0.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTWOPUR"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTWOPURRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_WOTAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTWOPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_WOTAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTWOPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' The exempt CST sales tags read VV_CSTAMT and VV_CSTTAXAMT from the S and SRBC rows
            ' at rate 0.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTSAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTSALRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_CSTTAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTSALTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_CSTTAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTSALRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' As in the other blocks, the sales-side VV_WOAMT at rate 0 is written under the
            ' EXEMPTCSTPURSAL name.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTPURSAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTPURSALRET"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_WOTAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTCSTPURSALTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_WOTAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTCSTPURSALRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' The exempt MRP tags read the PMRP, PRPCMRP, SMRP and SRBCMRP rows at rate 0, keeping
            ' them apart from the ordinary exempt figures.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPEXEMPTPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPEXEMPTPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPEXEMPTPURTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPEXEMPTPURRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPEXEMPTSLSAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPEXEMPTSLSRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "MRPEXEMPTSLSTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "MRPEXEMPTSLSRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' EXEMPTMRPVAL and its companions read VV_MRPVAL and VV_MRPTAX from the rate-0 S and
            ' SRBC rows.
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_MRPVAL")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTMRPVAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_MRPVAL")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTMRPRETVAL"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dTotCalAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_MRPTAX")
            dvatvalue = Format(dTotCalAmt, "#0.00")
            VATGroupType = "EXEMPTMRPTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            dPurRetInterSt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_MRPTAX")
            dvatvalue = Format(dPurRetInterSt, "#0.00")
            VATGroupType = "EXEMPTMRPRETTAX"
            sw.Write("<" & VATGroupType & ">" & Format(dvatvalue, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' Retail sales net of tax. NULL columns count as 0 on each row, then the totals are
            ' taken as sales minus tax minus surcharge. For example, sales of 1180.00 with 180.00
            ' tax and no surcharge give 1000.00. Only non-zero-rate, non-'C' local retail invoices
            ' in the inclusive range count, and the outer isnull returns 0 when nothing matches.
            ' This figure comes straight from QryVatSalesDtl, not from VAT_VALUES, and it is the
            ' only query that uses Compcondition.
            dSlsAmt = SQLCONN.GetValueFromTbl("Select " _
                                   & "isnull(Sum(isnull(SlsAmount,0)) - sum(isnull(SlsTaxAmt,0))-sum(isnull(Surcharge,0)),0) From QryVatSalesDtl" _
                                   & " where TAXPERC <> 0 and Status <> 'C' and SlsType ='LOCAL SALES' and SalesType = 'RETAIL INVOICE'" _
                                   & " and Sdate >=" & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and Sdate <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & "" & Compcondition & "", True, Nothing, 30)
            ' RETAILSAL is the only amount in the file that is narrowed by company when
            ' PRODUCTCODE is 5.
            sw.Write("<RETAILSAL>" & Format(dSlsAmt, "#0.00") & "</RETAILSAL>" & vbNewLine)
            sw.Write("<RETAILSR>" & Format(dTotRetAmt, "#0.00") & "</RETAILSR>" & vbNewLine)

            ' sum_tot is reused for every total below. It is reset to 0 and then overwritten by
            ' the next query, so no total carries over into the next one.
            Dim sum_tot As Double
            sum_tot = 0
            ' These totals span every VV_TAX_PERC, so register rates, other rates and zero-rate
            ' rows are added together. Each total is rounded to two places by the Format round
            ' trip before it is written.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            ' The round trip rounds before writing, so 2499.999 becomes "2500.00" and then 2500.
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The SRBC totals sit beside each S total: amount, CST amount, tax, CST tax, discount
            ' and surcharge.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALERETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The CST totals read VV_CSTAMT across all rates, so they include the CST figures
            ' written in the per-rate, other-rate and exempt blocks.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTSALEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTSALERETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The tax totals read VV_TAXAMT across all rates, for the S rows and for the SRBC
            ' rows.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALETAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALERETTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTSALETAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTSALERETTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' TOTSALDISCAMT is the S discount alone, while each per-rate SLSDISCAMT adds the SRBC
            ' discount to it. With an S discount of 10 and an SRBC discount of 4 at rate 5,
            ' D5SLSDISCAMT is 14.00, TOTSALDISCAMT is 10.00 and TOTSALRETDISCAMT is 4.00.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_DISCAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_DISCAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALRETDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The ADDTAX totals carry the surcharge column, which the per-rate blocks write under
            ' SUR names.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_Suramt")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALADDTAX"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_Suramt")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTSALRETADDTAX"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The purchase totals follow the same column order as the sales totals, reading P rows
            ' and then PRPC rows for each column.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTPURAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTPURRETAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURRETTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTPURTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTCSTPURRETTAXAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' TOTPURDISCAMT is the P discount alone, while each per-rate PURDISCAMT adds the PRPC
            ' discount to it. A P discount of 6 and a PRPC discount of 2 at one rate give 8.00 in
            ' the rate tag, but 6.00 here and 2.00 in TOTPURRETDISCAMT.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_DISCAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_DISCAMT")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURRETDISCAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' TOTPURADDTAX and TOTPURRETADDTAX hold the surcharge totals for the purchase side.
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_Suramt")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURADDTAX"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            sum_tot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_Suramt")
            sum_tot = Format(sum_tot, "#0.00")

            VATGroupType = "TOTPURRETADDTAX"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            ' The tax-free purchase query filters on the BILLDATE column when
            ' isBasedOnInvDateEnabled is 1 and on PDATE otherwise. Only the query at 915 reads
            ' grnOrInvDate here, and it is cleared again right after.
            If isBasedOnInvDateEnabled = 1 Then
                grnOrInvDate = "BILLDATE"
            Else
                grnOrInvDate = "PDATE"
            End If

            sum_tot = 0
            ' The four tax-free figures read the detail views directly rather than VAT_VALUES, so
            ' they do not depend on the Get* calls or on Compcondition. They count only FreeTax
            ' 'Y' rows at rate 0. BETWEEN includes both ends. Dates here are quoted directly
            ' rather than wrapped in sDateSpliter as at 134 and 755.
            sum_tot = SQLCONN.GetValueFromTbl(" select ISNULL(sum(PurchaseAmt),0) from qryVATPurchaseDtl where Freetax='Y' and PrhsTaxPerc=0 and " & grnOrInvDate & " between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", True, Nothing, 30)
            sum_tot = Format(sum_tot, "#0.00")
            VATGroupType = "TOTPURTAXFREEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)

            grnOrInvDate = ""

            sum_tot = 0
            ' Unlike the retail query, this sales query does not exclude Status 'C' rows and does
            ' not restrict the sale type or company. It counts every FreeTax 'Y' row at rate 0
            ' within the range.
            sum_tot = SQLCONN.GetValueFromTbl(" select ISNULL(sum(slsamount),0) from qryvatsalesdtl where FreeTax='Y' and taxperc=0 and sdate between  '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", True, Nothing, 30)
            sum_tot = Format(sum_tot, "#0.00")
            VATGroupType = "TOTSALETAXFREEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The sales-return tax-free figure filters on srdate and staxperc in
            ' qryvatsalesretdtl.
            sum_tot = SQLCONN.GetValueFromTbl(" select ISNULL(sum(salesretamt),0) from qryvatsalesretdtl where FreeTax='Y' and staxperc=0 and srdate between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", True, Nothing, 30)
            sum_tot = Format(sum_tot, "#0.00")
            VATGroupType = "TOTSALERETTAXFREEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            sum_tot = 0
            ' The purchase-return tax-free figure always filters on PRDate, whatever
            ' isBasedOnInvDateEnabled holds.
            sum_tot = SQLCONN.GetValueFromTbl(" select ISNULL(sum(PurchaseRetAmt),0) from qryvatpurchaseretdtl where FreeTax='Y' and PTaxPerc=0 and PRDate between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", True, Nothing, 30)
            sum_tot = Format(sum_tot, "#0.00")
            VATGroupType = "TOTPURRETTAXFREEAMT"
            sw.Write("<" & VATGroupType & ">" & Format(sum_tot, "#0.00") & "</" & VATGroupType & ">" & vbNewLine)
            ' The seventh and last progress step comes after the final query and before the root
            ' element is closed.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1


            ' The closing root tag is the last text written. Any element added after it would
            ' leave the file with content outside FORM200.
            sw.Write("</FORM200>" & vbNewLine)
            ' Close flushes the buffered writes, after the closing FORM200 tag has been written.
            sw.Close()

        Catch ex As Exception
            ' Only ex.Message is logged and the exception is not rethrown, so the caller cannot
            ' tell from this method whether the file was written in full. What was written is closed.
            If sw IsNot Nothing Then sw.Close()
            ' WriteErrorLog is called with bWriteLog True and bShowMessage False. It appends a
            ' tab-separated line with the time, "Functions", the method name and the message to
            ' ErrorLog.txt, and no message box is shown to the user.
            WriteErrorLog(ex.Message, True, "Functions", "DynamicGroupValuesToForm", False, "")
        End Try

    End Sub

End Class
