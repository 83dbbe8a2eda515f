' Builds tax-report output for a company: writeLog rewrites a bill log, and MeghalayaAnnexure
' queries CST purchases for a date range and writes one XML invoice list per supplier.
' MeghalayaAnnexure calls specialCherctorRemoval to turn each supplier's name and TIN into a file
' name. ProcessCommand evaluates a VB expression by compiling it in memory and invoking it, and
' set_Locale sets the current user's short-date format. The export reads shared settings such as
' is_hq, iglbCompCode, iHideCancel, sDefPath and sDateSpliter, and it clears the shared
' grnOrInvDate after building its query. Errors in the export, the locale setting and the name
' cleaner are logged through ErrorHandler.WriteErrorLog and not rethrown.
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports System.CodeDom.Compiler
Partial Public Class Functions
    Dim cmn_xd As New System.Xml.XmlDocument
    ''' <summary>
    ''' Declaring the upper bound as -1 gives an array with zero elements, so callers get an empty
    ''' Object array rather than Nothing.
    ''' </summary>
    Function dummyArray() As Object
        Dim dummy(-1) As Object
        Return dummy
    End Function
    ''' <summary>
    ''' Deleting the old file first means the log holds only this run, even though the writer opens
    ''' in append mode. Each row must have BILL_NO, Bill_Date, Bill_Amount and tax_Amount columns,
    ''' and dates print as dd-MM-yy.
    ''' </summary>
    Public Sub writeLog(ByVal rsPrechk As datatable)
        Dim fs As StreamWriter
        Dim i As Integer
        My.Application.DoEvents()

        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "\Karnataka_Negative_tax.log") Then
            System.IO.File.Delete(My.Application.Info.DirectoryPath + "\Karnataka_Negative_tax.log")
        End If
        ' Sets the shared STR_MYAPP_PATH to the application folder as a side effect of writing the
        ' log.
        STR_MYAPP_PATH = My.Application.Info.DirectoryPath
        fs = New StreamWriter(My.Application.Info.DirectoryPath + "\Karnataka_Negative_tax.log", True)
        ' Finally closes the writer even when a row lacks a column or fails to format, so the log
        ' file is not left open.
        Try
            fs.WriteLine(vbCrLf & vbCrLf & "Karnataka negative vat Status :" & Now)
            fs.WriteLine("--------------------------------------------------")
            fs.WriteLine(vbCrLf & "-------------------------------------------------")
            fs.WriteLine("Bill_no    Bill_date    Bill_amount    Tax_amount")
            fs.WriteLine("-------------------------------------------------")
            For i = 0 To rsPrechk.Rows.Count - 1    'for loop for checking amount and write into log file
                fs.WriteLine(rsPrechk.Rows(i)("BILL_NO") & "         " & Format(rsPrechk.Rows(i)("Bill_Date"), "dd-MM-yy") & "         " & rsPrechk.Rows(i)("Bill_Amount") & "         " & rsPrechk.Rows(i)("tax_Amount"))
            Next
        Finally
            fs.Close()
        End Try
    End Sub

#Region "Reflection"

    ''' <summary>
    ''' The command text follows "Return" in a generated shared function, so it must be a single VB
    ''' expression. For example, "2*(3+4)" compiles to Return 2*(3+4) and gives 7.0.
    ''' </summary>
    Private Function ProcessCommand(ByVal command As String) As Double
        Dim ObjectCodeProvider As New Microsoft.VisualBasic.VBCodeProvider
        Dim CompilerParameters As CompilerParameters = New CompilerParameters
        CompilerParameters.GenerateExecutable = False
        ' Each call compiles and loads a new assembly in memory, and nothing is written to disk.
        CompilerParameters.GenerateInMemory = True

        Dim SourceToCompile As String = "Imports System" & Environment.NewLine & "Namespace ns " & Environment.NewLine & "Public Class class1" & Environment.NewLine & _
        "Public Shared Function Evaluate()" & Environment.NewLine & _
            "Return " & command & Environment.NewLine & _
        "End Function" & Environment.NewLine & _
        "End Class" & Environment.NewLine & _
         "End Namespace"

        Dim CompilerResults As CompilerResults = ObjectCodeProvider.CompileAssemblyFromSource(CompilerParameters, New String() {SourceToCompile})

        ' Any compile error, including a syntax error in the command, surfaces as
        ' ArgumentOutOfRangeException and not as the compiler's own messages.
        If CompilerResults.Errors.Count > 0 Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End If

        Dim TypeInstance As System.Reflection.MethodInfo = CompilerResults.CompiledAssembly.GetType("ns.class1").GetMethod("Evaluate")
        Return Convert.ToDouble(TypeInstance.Invoke(Nothing, Nothing))
    End Function

#End Region
    ''' <summary>
    ''' Writes sShortDate under the current user's International settings. A failure, such as denied
    ''' registry access, is only logged.
    ''' </summary>
    Public Sub set_Locale()
        Try
            Call Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortDate", "dd/MM/yyyy")
        Catch Ex As Exception
            Call ErrorHandler.WriteErrorLog(Ex.Message, True, "Functions", "set_Locale", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Files are written only when stype equals CST_PURCHASE_XML.XLS in any letter case; for any
    ''' other stype the query runs and nothing is written.
    ''' </summary>
    Function MeghalayaAnnexure(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal stype As String)
        Dim L_rs As New DataTable
        Dim whr_qry As String = ""
        L_rs = Nothing
        Dim sQuery, str_fold As String
        Dim secondHlfQry As String = ""
        Dim destfile, dist_name, dist_tin, Str_inv_no, str_cst As String
        Dim exm_state As String = ""

        Dim ff As Long = FreeFile()
        Dim qrystr As String = ""
        destfile = ""
        dist_name = ""
        dist_tin = ""
        Str_inv_no = ""
        str_cst = ""
        Dim fil2 As System.IO.StreamWriter
        Dim i As Integer
        Try
            If is_hq = True Then
                ' The folder is named from both dates as ddMMMyyyy_ddMMMyyyy. HQ exports go under
                ' "HQ\". Other exports get a "_Compid_<code>" suffix so each company has its own
                ' folder.
                str_fold = "HQ\" & Format(dtpFrom, "ddMMMyyyy") & "_" & Format(dtpTo, "ddMMMyyyy")
            Else
                str_fold = Format(dtpFrom, "ddMMMyyyy") & "_" & Format(dtpTo, "ddMMMyyyy") & "_Compid_" & iglbCompCode
            End If


            ' Limits rows to the current company. Rows with Status 'C' are dropped only when
            ' iHideCancel is 1.
            secondHlfQry = " And CompId = " & iglbCompCode & " "
            If iHideCancel = 1 Then
                whr_qry = " And Status <> 'C' "
            Else
                whr_qry = ""
            End If

            ' grnOrInvDate picks the date column used by the second query only, and it is reset to
            ' empty once the query is built.
            If isBasedOnInvDateEnabled = 1 Then
                grnOrInvDate = "BILLDATE"
            Else
                grnOrInvDate = "PDATE"
            End If
            ' When iPurRepGenOn is 0, the range filters on BILL_DATE. Empty addresses and TINs
            ' become ".", and each row's PUR_AMT+PTAX_AMT is rounded before summing: 100.4+12.3
            ' gives 113, and 50.2+0 gives 50, so the group total is 163.
            If iPurRepGenOn = 0 Then
                sQuery = "SELECT DIST_NAME,CASE WHEN ISNULL(DIST_ADDRESS,'')='' THEN '.' " & _
                        "ELSE DIST_ADDRESS END AS DIST_ADDRESS," & _
                        "case when isnull(VAT_TIN,'') ='' then '.' else VAT_TIN end as VAT_TIN," & _
                        "COM_CODE,INV_NO,BILL_DATE,SUM(round(PUR_AMT+PTAX_AMT,0)) AS PUR_AMOUNT,PURCHASEORDER_NO,PURCHASEORDER_DATE " & _
                        "FROM QRYVATPURTNA1 WHERE BILL_DATE>=" + sDateSpliter + Format(dtpFrom, "yyyy-MM-dd") + sDateSpliter + "  AND " & _
                        "BILL_DATE <= " + sDateSpliter + Format(dtpTo, "yyyy-MM-dd") + sDateSpliter & " " & _
                        secondHlfQry + whr_qry + " AND PRHSTYPE = 'CST PURCHASE' AND PUR_CATG <> 'S' GROUP BY VAT_TIN,DIST_NAME,DIST_ADDRESS,INV_NO,BILL_DATE,PURCHASEORDER_NO,PURCHASEORDER_DATE,COM_CODE " & _
                        "ORDER BY DIST_NAME,VAT_TIN"
                L_rs = SQLCONN.GetDataTable(sQuery, Nothing)
            Else
                ' Filters on BILLDATE or PDATE and also groups by MRC_DATE, so rows that differ
                ' only in MRC_DATE stay as separate invoices.
                sQuery = "SELECT DIST_NAME,CASE WHEN ISNULL(DIST_ADDRESS,'')='' THEN '.' " & _
                           "ELSE DIST_ADDRESS END AS DIST_ADDRESS," & _
                           "case when isnull(VAT_TIN,'') ='' then '.' else VAT_TIN end as VAT_TIN," & _
                           "COM_CODE,INV_NO,BILL_DATE,SUM(round(PUR_AMT+PTAX_AMT,0)) AS PUR_AMOUNT,PURCHASEORDER_NO,PURCHASEORDER_DATE " & _
                           "FROM QRYVATPURTNA1 WHERE " + grnOrInvDate + ">=" + sDateSpliter + Format(dtpFrom, "yyyy-MM-dd") + sDateSpliter & "  AND " & _
                           "" + grnOrInvDate + " <= " + sDateSpliter + Format(dtpTo, "yyyy-MM-dd") + sDateSpliter & " " & _
                           secondHlfQry + whr_qry + " AND PRHSTYPE = 'CST PURCHASE' AND PUR_CATG <> 'S' GROUP BY VAT_TIN,DIST_NAME,DIST_ADDRESS,INV_NO,MRC_DATE,PURCHASEORDER_NO,PURCHASEORDER_DATE,COM_CODE,BILL_DATE ORDER BY DIST_NAME,VAT_TIN "
                L_rs = SQLCONN.GetDataTable(sQuery, Nothing)
            End If
            grnOrInvDate = ""
            If UCase(stype) = "CST_PURCHASE_XML.XLS" Then

                ' With no rows, no file is created or deleted.
                If L_rs.Rows.Count > 0 Then
                    dist_name = L_rs.Rows(0)("DIST_NAME")
                    dist_tin = L_rs.Rows(0)("VAT_TIN")
                    ' A name "A/B Traders" with TIN 123 becomes the file name "A-B
                    ' Traders_123.XML".
                    qrystr = dist_name & "_" & dist_tin & ".XML"
                    qrystr = specialCherctorRemoval(qrystr)
                    destfile = sDefPath & "\" & str_fold & "\" & qrystr & ""
                    ' An existing file with the same name is replaced, not appended to.
                    If IO.File.Exists(destfile) Then
                        IO.File.Delete(destfile)

                    End If
                    fil2 = New StreamWriter(destfile)
                    fil2.Write("")
                    fil2.Write("<invoiceList>" & vbCrLf)
                    For i = 0 To L_rs.Rows.Count - 1
                        ' This relies on the ORDER BY DIST_NAME,VAT_TIN in the query, which keeps
                        ' each supplier's rows together. One file is open at a time, and a file
                        ' closes when the name or TIN changes.
                        If L_rs.Rows(i)("DIST_NAME") = dist_name And L_rs.Rows(i)("VAT_TIN") = dist_tin Then
                            fil2.Write("<invoice>" & vbCrLf)
                            fil2.Write("<formType>C</formType>" & vbCrLf)
                            fil2.Write("<sellerTin>" & L_rs.Rows(i)("VAT_TIN") & "</sellerTin>" & vbCrLf)
                            ' Free text is escaped, so "&" or "<" in it keeps the file well-formed.
                            fil2.Write("<company>" & Security.SecurityElement.Escape(L_rs.Rows(i)("DIST_NAME") & "") & "</company>" & vbCrLf)
                            fil2.Write("<address>" & Security.SecurityElement.Escape(L_rs.Rows(i)("DIST_ADDRESS") & "") & "</address>" & vbCrLf)
                            fil2.Write("<state>" & "." & "</state>" & vbCrLf)
                            fil2.Write("<invoiceNumber>" & Security.SecurityElement.Escape(L_rs.Rows(i)("INV_NO") & "") & "</invoiceNumber>" & vbCrLf)
                            fil2.Write("<invoiceDate>" & Format(L_rs.Rows(i)("Bill_Date"), "dd-MMM-yyyy") & "</invoiceDate>" & vbCrLf)
                            ' The "#0" format rounds the summed amount to a whole number with no
                            ' separators.
                            fil2.Write("<invoiceValue>" & Format(L_rs.Rows(i)("PUR_AMOUNT"), "#0") & "</invoiceValue>" & vbCrLf)
                            ' A null commodity code is written as "." so that the element is never
                            ' empty.
                            fil2.Write("<commodity>" & IIf(IsDBNull(L_rs.Rows(i)("COM_CODE")) = True, ".", L_rs.Rows(i)("COM_CODE")) & "</commodity>" & vbCrLf)
                            fil2.Write("<purchaseOrderNumber>" & Security.SecurityElement.Escape(L_rs.Rows(i)("PURCHASEORDER_NO") & "") & "</purchaseOrderNumber>" & vbCrLf)
                            ' The purchase order date uses default string conversion and is not
                            ' escaped, unlike the neighbouring text fields.
                            fil2.Write("<purchaseOrderDate>" & L_rs.Rows(i)("PURCHASEORDER_DATE") & "</purchaseOrderDate>" & vbCrLf)
                            fil2.Write("<purpose>R</purpose>" & vbCrLf)
                            fil2.Write("</invoice>" & vbCrLf & vbCrLf)
                        Else
                            ' The supplier has changed, so the current list is closed and a new
                            ' file is opened for the new name and TIN pair.
                            fil2.Write("</invoiceList>")
                            fil2.Close()
                            dist_name = L_rs.Rows(i)("DIST_NAME")
                            dist_tin = L_rs.Rows(i)("VAT_TIN")
                            qrystr = dist_name & "_" & dist_tin & ".XML"
                            qrystr = specialCherctorRemoval(qrystr)
                            destfile = sDefPath & "\" & str_fold & "\" & qrystr & ""
                            If IO.File.Exists(destfile) Then
                                IO.File.Delete(destfile)

                            End If
                            fil2 = New StreamWriter(destfile)
                            fil2.Write("<invoiceList>" & vbCrLf)
                            ' Stepping back lets Next revisit this row, which now matches and goes
                            ' into the new file. With rows A, A, B: at i=2 B opens its file, i
                            ' drops to 1, and Next returns to 2.
                            i = i - 1
                        End If
                    Next
                    ' Closes the list for the last supplier, which no supplier change would close.
                    fil2.Write("</invoiceList>")
                    fil2.Close()
                End If

            End If
        Catch ex As Exception
            ' Closes a writer left open by the failure. The error is then logged and not rethrown,
            ' so callers see no exception.
            If fil2 IsNot Nothing Then fil2.Close()
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "MeghalayaAnnexure", False, "")
        End Try
    End Function
    ''' <summary>
    ''' Replaces each of &gt; &lt; * / \ | ? with "-" and leaves other characters unchanged. For an
    ''' empty input the result is never assigned, so the function returns Nothing.
    ''' </summary>
    Function specialCherctorRemoval(ByVal qrystr As Object)
        Try
            If qrystr <> "" Then
                qrystr = Replace(qrystr, ">", "-")
                qrystr = Replace(qrystr, "<", "-")
                qrystr = Replace(qrystr, "*", "-")
                qrystr = Replace(qrystr, "/", "-")
                qrystr = Replace(qrystr, "\", "-")
                qrystr = Replace(qrystr, "|", "-")
                qrystr = Replace(qrystr, "?", "-")
                specialCherctorRemoval = qrystr
            End If
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "specialCherctorRemoval", False, "")
        End Try
    End Function
    
End Class
