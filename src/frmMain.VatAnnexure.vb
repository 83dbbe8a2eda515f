' Builds a VAT annexure export. VatAnnexure reads a query and sheet name from a tagged text file,
' fills in date and company placeholders, loads the rows through SQLCONN into grd, then calls
' ExportCSV. getXMLValue reads a child element's text under the first node of the shared
' cmn_nodlst, and ProcessCommand evaluates a VB expression string by compiling it in memory.
' Failures in getXMLValue and VatAnnexure are logged through WriteErrorLog and are not rethrown.
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Excel
Imports Newtonsoft
Imports Newtonsoft.Json
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the node name is upper-cased before the compare, so nodeName must be passed in upper
    ''' case. If no child matches, or an error is logged, the function returns Nothing.
    ''' </summary>
    Function getXMLValue(ByVal nodeName As String)
        Try
            For Each xn In cmn_nodlst.Item(0).ChildNodes
                If UCase(xn.Name) = nodeName Then
                    Return xn.InnerText
                End If
            Next
        Catch ex As Exception
            Call WriteErrorLog(ex.Message, True, "frmMain", "getXMLValue", False, "")
        End Try
    End Function

    Private Function ProcessCommand(ByVal command As String) As Double
        Dim csProv As New Microsoft.VisualBasic.VBCodeProvider
        Dim cplr As System.CodeDom.Compiler.CompilerParameters
        cplr = New System.CodeDom.Compiler.CompilerParameters
        With cplr
            .GenerateExecutable = False
            .GenerateInMemory = True
        End With

        Dim compResult As System.CodeDom.Compiler.CompilerResults
        Dim methodInfo As System.Reflection.MethodInfo
        ' command becomes the body of a Return statement, so it must be a single VB expression;
        ' for example "2 * (3 + 4)" compiles and Evaluate yields 14.
        Dim expressionClass As String = "Imports System" & Environment.NewLine & _
 "Namespace ns " & Environment.NewLine & _
 "Public Class class1" & Environment.NewLine & _
 "Public Shared Function Evaluate()" & Environment.NewLine & _
 "Return " & command & Environment.NewLine & _
 "End Function" & Environment.NewLine & _
 "End Class" & Environment.NewLine & _
 "End Namespace"

        compResult = csProv.CompileAssemblyFromSource(cplr, expressionClass)

        ' A compile error becomes an ArgumentOutOfRangeException, while errors raised inside
        ' Evaluate propagate from Invoke.
        If compResult.Errors.Count > 0 Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        Else
            methodInfo = compResult.CompiledAssembly.GetType("ns.class1").GetMethod("Evaluate")
            Return Convert.ToDouble(methodInfo.Invoke(Nothing, Nothing))
        End If
    End Function

    Public Sub VatAnnexure(ByVal path As String, ByVal iniPath As String, ByVal shname As String, ByVal formname As String)
        Dim sr, strCase As String
        Dim QryField(100) As String
        Dim colField(100) As String
        Dim dTable As DataTable
        strCase = ""
        dTable = New DataTable
        Try
            Dim readfile As StreamReader = New StreamReader(iniPath)
            Do
                sr = readfile.ReadLine()
                If Trim(sr) <> "" Then
                    ' A later tagged line overwrites an earlier one, so the last <QUERY> and
                    ' <SNAME> lines win.
                    If InStr(sr, "<QUERY>") <> 0 Then strCase = Replace(sr, "<QUERY>", "")
                    If InStr(sr, "<SNAME>") <> 0 Then StName = Replace(sr, "<SNAME>", "")
                End If
            Loop Until sr Is Nothing
            readfile.Close()

            strCase = Replace(strCase, "<<FROMDATE>>", sDateSpliter & Format(dtpFrom.Value, dteFormat) & sDateSpliter)
            strCase = Replace(strCase, "<<TODATE>>", sDateSpliter & Format(dtpTo.Value, dteFormat) & sDateSpliter)

            ' Only product codes 3, 5 and 6 get the company filter, with single quotes doubled, so
            ' a code of O'X becomes 'O''X'. Other codes just drop the placeholder.
            If PRODUCTCODE = 3 Or PRODUCTCODE = 5 Or PRODUCTCODE = 6 Then
                strCase = Replace(strCase, "<<COMPID>>", " AND COMPID = '" & Replace(CStr(iglbCompCode), "'", "''") & "'")
            Else
                strCase = Replace(strCase, "<<COMPID>>", "")
            End If

            dTable = SQLCONN.GetDataTable(strCase, Nothing)
            grd.DataSource = dTable
            ' Lets pending UI messages run so the grid refreshes before ExportCSV is called.
            Application.DoEvents()

            ExportCSV(path, shname)

        Catch ex As Exception
            Call WriteErrorLog(ex.Message & vbNewLine & formname & " \ " & shname, True, "frmMain", "VatAnnexure", False, "")
        End Try
    End Sub
End Class
