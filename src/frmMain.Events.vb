' Drives the main form's VAT export workflow, writing its output through state shared across the
' partial class. Header and NewLine write HTML text to the shared objWriter. ExportCSV and the
' BeginExport handler send the bound grid grd to an .xls workbook. The month combo fills the date
' pickers, which CmdConsolidate_Click reads to copy each selected template into a dated folder
' before passing it to Templateselection. consolidatedEFilling imports every file in a folder into
' SQL staging tables through an external importer, merges them with renumbered serials, and
' exports the result through ExportCSV.
Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports Infragistics.Win.Misc
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinGrid.ExcelExport
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " declaration "

#End Region

    Public Sub NewLine()
        objWriter.Write(vbNewLine)
    End Sub

    ''' <summary>
    ''' Maps the one-letter codes L, R and C to HTML align words and passes any other value through
    ''' unchanged. For example, Header("Sales", "C", 2) writes "&lt;H2 ALIGN
    ''' =CENTER&gt;Sales&lt;/H2&gt;" plus a line break. Errors are logged rather than raised.
    ''' </summary>
    Public Sub Header(ByVal str As String, ByVal ALIGN As String, Optional ByVal size As Integer = 3)
        Try
            If ALIGN = "L" Then
                ALIGN = "LEFT"
            ElseIf ALIGN = "R" Then
                ALIGN = "RIGHT"
            ElseIf ALIGN = "C" Then
                ALIGN = "CENTER"
            End If
            str = "<H" & size & " ALIGN =" & ALIGN & ">" & str & "</H" & size & ">"
            objWriter.Write(str & vbNewLine)
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "Header", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the target path without an extension, then lets the exporter add ".xls". An empty
    ''' shname with a name outside the listed templates exports straight to str &amp; ".xls".
    ''' </summary>
    Public Sub ExportCSV(ByVal str As String, ByVal shname As String)
        If CoMMonVariable.Formaname = "TamilNaduExportAnnxure.xls" Or CoMMonVariable.Formaname = "TN_Annexure_with_SR_value_in_Negative.xls" Or CoMMonVariable.Formaname = "TN_Annxure_orderby_TaxPerc.xls" Or CoMMonVariable.Formaname = "TN_Annxure_PR_Based_on_AdjustedDate.xls" Or CoMMonVariable.Formaname = "TN_Annxure_Purchase_based_on_InvoiceDate.xls" Or CoMMonVariable.Formaname = "TN_Annxure_Sal_WithoutCT_Pur_WithoutCA.xls" Or CoMMonVariable.Formaname = "TN_Annxure_withCSTSales.xls" Then
            ' For the listed annexure templates the file name is the VAT TIN, the two-digit month
            ' of dtTo, its four-digit year, then shname. The IIf pads a month of 3 to "03" so
            ' names sort and match a fixed width.
            str = str & "\" & CoMMonVariable.strVATTIN & IIf(Len(CoMMonVariable.dtTo.Month.ToString()) = 1, "0" & CoMMonVariable.dtTo.Month.ToString(), CoMMonVariable.dtTo.Month.ToString()) & CoMMonVariable.dtTo.Year & shname
        Else
            If shname <> "" Then
                str = str & "\" & shname
            End If
        End If
        UGExcelExporter.Export(grd, str & ".xls")
    End Sub

    Private Sub UGExcelExporter_BeginExport(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.ExcelExport.BeginExportEventArgs) Handles UGExcelExporter.BeginExport
        ' Names the first worksheet from CoMMonVariable.StName at export start, so StName must
        ' hold the wanted sheet name before ExportCSV runs.
        e.CurrentWorksheet.Workbook.Worksheets(0).Name = CoMMonVariable.StName
    End Sub

    Private Sub picVat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picVat.Click
        ' HQ installations keep their output in an HQ subfolder. Either folder is created if
        ' absent so Explorer never opens a missing path.
        If is_hq = True Then
            If System.IO.Directory.Exists(sDefPath & "\HQ") = False Then
                System.IO.Directory.CreateDirectory(sDefPath & "\HQ")
            End If
            Dim apppath As String = sDefPath & "\HQ"
            System.Diagnostics.Process.Start("explorer.exe", apppath)
        Else
            If System.IO.Directory.Exists(sDefPath) = False Then
                System.IO.Directory.CreateDirectory(sDefPath)
            End If
            Dim apppath As String = sDefPath
            System.Diagnostics.Process.Start("explorer.exe", apppath)
        End If

    End Sub


    Private Sub picWebSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picWebSite.Click
        Dim xmldoc As New XmlDocument
        Dim nd As XmlNode
        Dim ndlist As XmlNodeList


        Try


            ' Does nothing if the config file is absent. Under the first CONFIG/VAT node, each
            ' child's second child is compared with sState, and the first match launches its third
            ' child's text through the shell.
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                xmldoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                ndlist = xmldoc.SelectNodes("CONFIG/VAT")
                For Each nd In ndlist.Item(0).ChildNodes
                    If CoMMonVariable.sState = nd.ChildNodes.Item(1).InnerText Then

                        Dim wsite As String = nd.ChildNodes.Item(2).InnerText
                        System.Diagnostics.Process.Start(wsite)
                        ' Exit Try stops at the first matching state. A missing node or a child
                        ' with too few entries throws, which is caught and logged.
                        Exit Try
                    End If
                Next
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "picWebSite_Click", False, "")
        End Try

    End Sub

    Private Sub cmbMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMonth.SelectedIndexChanged

        Dim ToDate, FromDate As String
        ' A dictionary value of 0 means a custom range with editable pickers. Any other value is
        ' the month number, and the pickers are locked to that whole month.
        If dictionary.Item(cmbMonth.Text) <> 0 Then
            dtpFrom.Enabled = False
            dtpTo.Enabled = False
            ' Months follow an April-to-March year. April onward belongs to the current year only
            ' once today is past March. For example, picking June while today is in February gives
            ' June 1 to June 30 of the previous year.
            If dictionary.Item(cmbMonth.Text) > 3 Then
                If Month(Now.Date) > 3 Then
                    FromDate = cmbMonth.Text & " 01, " & Year(Now.Date)
                    ToDate = cmbMonth.Text & " " & NDays(dictionary.Item(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date)
                Else
                    FromDate = cmbMonth.Text & " 01, " & Year(Now.Date) - 1
                    ToDate = cmbMonth.Text & " " & NDays(dictionary.Item(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date) - 1
                End If
            Else
                ' January to March always use the current calendar year.
                FromDate = cmbMonth.Text & " 01, " & Year(Now.Date)
                ToDate = cmbMonth.Text & " " & NDays(dictionary.Item(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date)
            End If
            ' The strings look like "June 01, <year>". This relies on cmbMonth.Text being a month
            ' name DateTime.Parse accepts under the current culture.
            dtpFrom.Value = DateTime.Parse(FromDate)
            dtpTo.Value = DateTime.Parse(ToDate)
        ElseIf dictionary.Item(cmbMonth.Text) = 0 Then
            dtpFrom.Refresh()
            dtpTo.Refresh()
            dtpFrom.Enabled = True
            dtpTo.Enabled = True
            dtpFrom.Value = Now.Date
            dtpTo.Value = Now.Date
        End If
    End Sub

    ''' <summary>
    ''' Returns the day count for a month number. February is 29 whenever Y is divisible by 4,
    ''' otherwise 28. A value of 0 gives 31. Any number above 12 matches no branch and returns the
    ''' Integer default of 0.
    ''' </summary>
    Public Function NDays(ByVal d As Integer, ByVal Y As Integer) As Integer
        Try
            If d = 1 Or d = 3 Or d = 5 Or d = 7 Or d = 8 Or d = 10 Or d = 12 Then
                NDays = 31
                Exit Function
            End If
            If d = 4 Or d = 6 Or d = 9 Or d = 11 Then
                NDays = 30
                Exit Function
            End If
            If d = 2 And Y Mod 4 = 0 Then
                NDays = 29
                Exit Function
            End If
            If d = 2 And Y Mod 4 <> 0 Then
                NDays = 28
                Exit Function
            End If
            If d = 0 Then
                NDays = 31
                Exit Function
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "NDays", False, "")
        End Try
    End Function

    Private Sub DtGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DtGrid.KeyDown

        ' Enter or Space toggles the Select checkbox of the active row only. This needs an active
        ' row, since ActiveRow is read for every row in the loop.
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Space Then
            Dim row As Infragistics.Win.UltraWinGrid.UltraGridRow
            For Each row In DtGrid.Rows
                If row.Index = DtGrid.ActiveRow.Index Then
                    If row.Cells("Select").Value = True Then
                        row.Cells("Select").Value = False
                    Else
                        row.Cells("Select").Value = True
                    End If
                End If
            Next
        End If

    End Sub

    Private Sub CmdConsolidate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdConsolidate.Click
        ' The flag is cleared here and checked after each template, so a True set during
        ' Templateselection ends the whole run at once.
        ResetOperation = False
        Dim objsd As New Functions
        Dim iTmplPath As String = ""
        dtFrom = dtpFrom.Value
        dtTo = dtpTo.Value

        Dim L_FOLDER As String = ""
        Dim alretflag As Boolean
        Dim FoldName As String


        StrState = sState

        ' Buttons stay disabled until the loop finishes or the error handler re-enables them,
        ' which prevents a second run from starting mid-export.
        cmdExport.Enabled = False
        cmdVatSettings.Enabled = False
        cmdClose.Enabled = False
        CmdConsolidate.Enabled = False

        Dim fpath As String = ""

        Try
            pbMain.Value = 0
            pbMain.Minimum = 0
            ' Only two of the ten progress steps are taken before the loop, and the bar is reset
            ' to 0 once the loop ends.
            pbMain.Maximum = 10
            pbMain.Value = 1

            Call objsd.DynamicGroupValuesToForm(dtpFrom.Value, dtpTo.Value, "PRINTER", Nothing)
            pbMain.Value = pbMain.Value + 1

            For i As Integer = 0 To DtGrid.Rows.Count - 1
                ' A row is processed only if its FormName contains ".XLS" in any case, is ticked,
                ' and exists under apppath\Forms\<state>.
                If InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS") Then
                    If DtGrid.Rows(i).Cells("Select").Value = True Then
                        alretflag = True
                        If File.Exists(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value) Then

                            ' The folder name joins both picker dates as day, abbreviated month
                            ' and four-digit year, separated by an underscore. Every template of
                            ' one run therefore lands in the same folder, and CreateDirectory does
                            ' nothing if it already exists.
                            FoldName = Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy")

                            L_FOLDER = sDefPath & "\" & FoldName
                            Directory.CreateDirectory(L_FOLDER)

                            fpath = L_FOLDER & "\" & DtGrid.Rows(i).Cells("FormName").Value

                            ' The copy overwrites any earlier export of the same name.
                            ' Templateselection then works on the copy, with the template's
                            ' matching .INI taken from the source folder.
                            File.Copy(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value, _
                                      L_FOLDER & "\" & DtGrid.Rows(i).Cells("FormName").Value, True)

                            Templateselection(L_FOLDER & "\" & DtGrid.Rows(i).Cells("FormName").Value, _
                                          apppath & "\Forms\" & sState & "\" & Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS", ".INI"), UCase(iTmplPath), L_FOLDER, True, Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS", ""))

                            If ResetOperation = True Then Exit Sub

                        End If
                    End If
                End If
            Next

            pbMain.Value = 0

            ' alretflag is set by any ticked .XLS row, whether or not its template file was found.
            If alretflag Then
                MsgBox("Successfully Exported to Excel! Please find the Excel from Application Path", MsgBoxStyle.Information)

                Process.Start("explorer.exe", L_FOLDER)
            End If

            cmdExport.Enabled = True
            cmdClose.Enabled = True
            CmdConsolidate.Enabled = True
            cmdVatSettings.Enabled = True

        Catch ex As Exception
            ' A locked output file is detected only by the English text of the exception message.
            ' All other errors are logged, and both paths re-enable the buttons.
            If InStr(ex.Message, "because it is being used by another process") Then
                MsgBox("Some Excel Document is already opned in the same name of Exporting documant.Kindly close and try again!", MsgBoxStyle.Information)
                cmdExport.Enabled = True
                cmdClose.Enabled = True
                CmdConsolidate.Enabled = True
                cmdVatSettings.Enabled = True
            Else
                WriteErrorLog(ex.Message, True, "frmMain", "CmdConsolidate_Click", False, "")
                pbMain.Value = 0
                cmdExport.Enabled = True
                cmdClose.Enabled = True
                CmdConsolidate.Enabled = True
                cmdVatSettings.Enabled = True
            End If
            Exit Sub
        End Try
    End Sub




    ''Consolidated form VAT and Sales

    Public Sub consolidatedEFilling(ByVal consolfolder As String, ByVal path As String, ByVal iniPath As String, ByVal excelname As String, Optional ByVal stype As String = "")

        ' Reads the sheet name from the INI, imports each file in consolfolder into its own
        ' numbered staging table, and merges them into fnal_con_tbl. It then renumbers serial_no
        ' and exports the merged grid to path.
        Dim unionQry As String = ""
        Dim di As DirectoryInfo
        Dim fi As FileInfo()
        Dim sourceFile As FileInfo
        Dim iCount As Integer
        Dim sSheet As StreamReader ' Add a stream to read the file.
        Dim sTemp As String = "" ' Holds the line just read.
        Dim TempTable As String

        sSheet = New StreamReader(iniPath)
        Do
            sTemp = sSheet.ReadLine ' Read next line of a txt file

            ' ReadLine returns Nothing at end of file, and Trim(Nothing) gives "", so the last
            ' pass is harmless before the loop test ends it.
            If Trim(sTemp) <> "" Then
                If InStr(sTemp, "<SNAME>") Then
                    ' Only the tag text is removed, and a later <SNAME> line overwrites an earlier
                    ' one.
                    StName = Replace(sTemp, "<SNAME>", "")
                End If
            End If


        Loop Until sTemp Is Nothing

        sSheet.Close()

        'Get the files in from the directory
        di = New DirectoryInfo(consolfolder)
        ' Every file in the folder is imported whatever its extension, in the order GetFiles
        ' returns them.
        fi = di.GetFiles()
        'Iterate through the array of files
        For Each sourceFile In fi
            'Get the index
            iCount = iCount + 1
            TempTable = "Temp_Annexture_" & iCount
            ' Drops any leftover staging table with this number so the importer starts fresh.
            SQLCONN.ExecuteQry("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID('" & TempTable & "') AND type in ('U')) DROP TABLE " & TempTable & "", True, Nothing, 30000)
            ' With Wait True and timeout -1, Shell blocks until the importer exits, so each table
            ' is complete before it joins the union. The file path is quoted to allow spaces.
            Shell(My.Application.Info.DirectoryPath & "\AP_Pur_imp.exe " & PRODUCT_NAME & " " & dbname & " """ & sourceFile.FullName & """ " & StName & " " & TempTable, AppWinStyle.Hide, True, -1)
            ' For three files this builds "select * from Temp_Annexture_1 union all select * from
            ' Temp_Annexture_2 union all select * from Temp_Annexture_3". UNION ALL needs every
            ' staging table to share one column layout.
            unionQry = unionQry & IIf(iCount <> 1, " union all ", "") & " select * from " & TempTable
        Next

        If unionQry <> "" Then
            Dim tbl As New DataTable
            SQLCONN.ExecuteQry("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID('fnal_con_tbl') AND type in ('U')) DROP TABLE fnal_con_tbl", True, Nothing, 30000)
            SQLCONN.ExecuteQry("select * into fnal_con_tbl from (" & unionQry & ") as a", True, Nothing, 30000)
            ' The temporary identity column numbers the merged rows 1 to n. Its value is copied
            ' into serial_no and the column is dropped, so the imported data must already have a
            ' serial_no column.
            SQLCONN.ExecuteQry("alter table fnal_con_tbl add Tsid int identity(1,1) ", True, Nothing, 30000)
            SQLCONN.ExecuteQry("UPDATE fnal_con_tbl SET serial_no=TSID ", True, Nothing, 30000)
            SQLCONN.ExecuteQry("ALTER TABLE fnal_con_tbl DROP COLUMN TSID ", True, Nothing, 30000)
            tbl = SQLCONN.GetDataTable("select * from fnal_con_tbl ", Nothing)
            grd.DataSource = tbl
            ' Lets the grid process its new binding before the exporter reads it.
            Application.DoEvents()
            ExportCSV(path, "")
        End If

    End Sub

    Private Sub dtpFrom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpFrom.ValueChanged
        ' Stops the To picker from accepting a date earlier than From.
        dtpTo.MinDate = dtpFrom.Value
    End Sub


End Class
