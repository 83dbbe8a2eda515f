' Runs the VAT export for the selected forms. The grid is laid out first, and the export click
' then optionally validates the period's data through the Proc_Karnataka_Vatvalidation stored
' procedure. The click then walks the selected grid rows, producing XML e-files through Functions
' or copying Excel templates into a period folder and filling them through Templateselection. Both
' executeKarnataka overloads read the form fields dtFrom, dtTo and dbname, so the click assigns
' dtFrom and dtTo before calling them. Each overload returns the procedure's @result text, which
' the caller splits on "@" and treats as success only when the first part is "SUCCESS".
Imports System.Data.SqlClient
Imports Infragistics.Win.UltraWinGrid
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Office.Interop
Imports Infragistics.Win
Imports Infragistics.Excel
Imports Newtonsoft.Json
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private consolidatedAnnexureSheet As Object
    Private bulkHqCell As String

    ''' <summary>
    ''' Columns are addressed by position, so the bound table needs at least three columns plus one
    ''' named "type". Column 0 becomes the checkbox read later as "Select", and columns 1 and 2 are
    ''' read-only.
    ''' </summary>
    Private Sub DtGrid_InitializeLayout_1(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles DtGrid.InitializeLayout
        DtGrid.DisplayLayout.GroupByBox.Hidden = True
        DtGrid.DisplayLayout.Bands(0).Columns(0).Width = 100
        DtGrid.DisplayLayout.Bands(0).Columns(1).Width = 420
        DtGrid.DisplayLayout.Bands(0).Columns(2).Width = 200
        DtGrid.DisplayLayout.Bands(0).Columns(2).CellActivation = Activation.Disabled
        DtGrid.DisplayLayout.Bands(0).Columns(1).CellActivation = Activation.Disabled
        DtGrid.DisplayLayout.Bands(0).Columns(0).Style = ColumnStyle.CheckBox
        DtGrid.DisplayLayout.Bands(0).Columns("type").SortIndicator = SortIndicator.Descending
        DtGrid.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.Select
        DtGrid.DisplayLayout.Override.HeaderAppearance.TextHAlign = Infragistics.Win.HAlign.Center
        DtGrid.DisplayLayout.Override.HeaderAppearance.FontData.Bold = DefaultableBoolean.True
        DtGrid.DisplayLayout.Override.HeaderAppearance.ForeColor = Color.DarkBlue
    End Sub
    Private Sub cmdExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExport.Click

        Dim flag As Boolean
        Dim strfullpath As String, directory_name As String
        Dim obj As New Functions
        Dim objExport As Functions
        Dim msgStatus As String
        Dim shortpath As String = ""
        ' These fields must be set here, before any executeKarnataka call, because both overloads
        ' format them into @FromDate and @ToDate.
        dtFrom = dtpFrom.Value
        dtTo = dtpTo.Value
        Dim result As String
        Dim arraycheck() As String
        Dim statecode As Integer
        Dim strDirectory As String = ""
        StrState = sState
        ' The buttons are disabled for the whole run; every exit path below re-enables them,
        ' together with CmdConsolidate.
        cmdExport.Enabled = False
        cmdClose.Enabled = False
        cmdVatSettings.Enabled = False
        strfullpath = ""
        objExport = New Functions
        Try
            pbMain.Value = 0
            pbMain.Minimum = 0
            pbMain.Maximum = 10
            pbMain.Value = 1
            ' Loads the VRINVBASED sequence value from the base database's Med_SEQ_MAST into
            ' isBasedOnInvDateEnabled.
            isBasedOnInvDateEnabled = SQLCONN.GetValueFromTbl("SELECT msqm_tran_slno FROM " & basedbname & "..Med_SEQ_MAST WHERE msqm_tran_type = 'VRINVBASED'", True)
            obj.DynamicGroupValuesToForm(dtpFrom.Value, dtpTo.Value, "PRINTER")
            pbMain.Value = pbMain.Value + 1
            ' statecode is sent as @status: 1 for Karnataka, Tamil Nadu and Goa, 0 for every other
            ' state.
            If (sState = "KARNATAKA") Or (sState = "TAMILNADU") Or (sState = "GOA") Then
                statecode = 1
            Else
                statecode = 0
            End If
            ' Validation is skipped entirely when PRODUCTCODE is 6 or 7.
            If PRODUCTCODE <> 6 And PRODUCTCODE <> 7 Then
                Using cmd = SQLCONN.getCommand()
                    ' The first call passes isCheck = 1 and only checks the data. A reply of
                    ' "SUCCESS@1" splits into "SUCCESS" and "1", so the prompt appears. A plain
                    ' "SUCCESS" has no "@", so the export goes ahead without asking.
                    result = executeKarnataka(cmd, 1, statecode)
                    arraycheck = result.Split("@")
                    If arraycheck(0) <> "SUCCESS" Then
                        MsgBox("Error occurred: Procedure Failed." & vbNewLine & result & ". ")
                        Me.Close()
                    ElseIf result.Contains("@") Then
                        ' arraycheck(1) is a string compared with the number 1, so VB converts it
                        ' and "1" matches.
                        If arraycheck(0) = "SUCCESS" And arraycheck(1) = 1 Then
                            msgStatus = MsgBox("For " & sState & " Govt. restricted the special characters in customer\supplier\invoice no for vat e-filing. " & vbNewLine & "If you click 'Yes' it will be removed from masters" + _
                                            " if the details contain special character like !,@,#,&,...." & vbNewLine & "Are you sure wish to continue?", vbYesNo, "Vat Reporter")
                            If msgStatus = vbYes Then
                                ' Passing isCheck = 0 asks the procedure to strip the special
                                ' characters. The same command can be reused because
                                ' executeKarnataka clears its parameters after a successful run.
                                result = executeKarnataka(cmd, 0, statecode)
                                arraycheck = result.Split("@")
                                If arraycheck(0) <> "SUCCESS" Then
                                    MsgBox("Error occurred: Procedure Failed." & vbNewLine & result & ". ")
                                    Me.Close()
                                ElseIf arraycheck(0) = "SUCCESS" Then
                                    MsgBox("Kindly verify the removed special character details in audit report from POS.", MsgBoxStyle.Information, "Vat Reporter")
                                End If
                            ElseIf msgStatus = vbNo Then
                                Me.Close()
                            End If
                        End If
                    End If
                End Using
            End If
            Dim i As Integer
            Dim strFormName As String
            ' Every grid row is tested twice: once as an XML e-file form and once as an Excel
            ' template. Only rows whose Select checkbox is ticked produce output.
            For i = 0 To DtGrid.Rows.Count - 1
                If (InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), "XML") <> 0) And DtGrid.Rows(i).Cells("Select").Value = True Then
                    flag = True
                    strFormName = UCase(DtGrid.Rows(i).Cells("FormName").Value)
                    If is_hq Then
                        ' The folder name is both dates in ddMMMyyyy form joined by "_". HQ output
                        ' sits under an HQ subfolder, and other output gets "_Compid_" and the
                        ' company code appended.
                        directory_name = "HQ\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy")
                    Else
                        directory_name = Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy") & "_Compid_" & iglbCompCode
                    End If
                    strDirectory = sDefPath & "\" & directory_name
                    Directory.CreateDirectory(strDirectory)
                    ' XML forms are generated only for Karnataka and Meghalaya; for any other
                    ' state the folder is created but nothing is written.
                    Select Case sState
                        Case "KARNATAKA"
                            objExport.Karnatakaefile(dtpFrom.Value, dtpTo.Value, strFormName)
                        Case "MEGHALAYA"
                            objExport.MeghalayaAnnexure(dtpFrom.Value, dtpTo.Value, strFormName)
                    End Select
                End If
                ' Because ".XLS" is a prefix of ".XLSM" and ".XLSB", the first test already
                ' matches those names, so the ".XLSM" test adds nothing. Names that also contain
                ' "XML" are left to the branch above.
                If (InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS") <> 0 Or InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLSM") <> 0) And (InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), "XML") = 0) Then
                    Formaname = DtGrid.Rows(i).Cells("FormName").Value
                    If DtGrid.Rows(i).Cells("Select").Value = True Then
                        flag = True
                        ' A ticked row whose template file is absent from Forms\<state> still sets
                        ' flag but copies nothing.
                        If System.IO.File.Exists(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value) Then
                            If is_hq Then
                                directory_name = "HQ\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy")
                            Else
                                directory_name = Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy") & "_Compid_" & iglbCompCode
                            End If
                            strDirectory = sDefPath & "\" & directory_name
                            If Not Directory.Exists(strDirectory) Then
                                Directory.CreateDirectory(strDirectory)
                            End If
                            strfullpath = strDirectory & "\" & DtGrid.Rows(i).Cells("FormName").Value
                            ' The template is copied with overwrite on, so an earlier export of
                            ' the same period is replaced. If that file is open, the copy fails
                            ' and is handled in the catch below.
                            File.Copy(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value, strDirectory & "\" & DtGrid.Rows(i).Cells("FormName").Value, True)
                            ' The settings path is built from the upper-cased name, so
                            ' "Form1.xlsm" becomes "FORM1.XLSM" and then "FORM1.INI". The last
                            ' argument is not upper-cased: "Form1.XLSM" becomes "Form1" and
                            ' "vat.xls" becomes "vat.INI", while a mixed-case extension such as
                            ' ".Xlsm" passes through unchanged.
                            Me.Templateselection(strDirectory & "\" & DtGrid.Rows(i).Cells("FormName").Value, apppath & "\Forms\" & sState & "\" & Replace(Replace(Replace(Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLSB", ".ini"), ".XLSM", ".INI"), ".xls", ".INI"), ".XLS", ".INI"), UCase(shortpath), strDirectory, False, Replace(Replace(Replace(DtGrid.Rows(i).Cells("FormName").Value, ".XLSM", ""), ".XLS", ".INI"), ".xls", ".INI"))
                        End If
                    End If
                End If
            Next
            pbMain.Value = 0
            ' flag is set by any selected XML or Excel row. Explorer opens strDirectory, which
            ' holds the folder of the last row processed.
            If flag = True Then
                MsgBox("Successfully Exported! Please find the Data from Application Path", vbInformation)
                Diagnostics.Process.Start("explorer.exe", strDirectory)
            End If
            cmdExport.Enabled = True
            cmdClose.Enabled = True
            CmdConsolidate.Enabled = True
            cmdVatSettings.Enabled = True
        Catch ex As Exception
            ' A locked output file is recognised only by this message text. It gets a friendly
            ' message and an early return, and is not written to the error log.
            If InStr(ex.Message, "because it is being used by another process") Then
                MsgBox("Some Document is already opened in the same name of Exporting document.Kindly close and try again!", vbInformation)
                cmdExport.Enabled = True
                cmdClose.Enabled = True
                CmdConsolidate.Enabled = True
                cmdVatSettings.Enabled = True
                Return
            End If
            ' All other failures are logged, and the buttons are re-enabled so the user can retry.
            ErrorHandler.WriteErrorLog(ex.Message, True, "frmMain", "cmdExport_Load", False)
            cmdExport.Enabled = True
            cmdClose.Enabled = True
            CmdConsolidate.Enabled = True
            cmdVatSettings.Enabled = True
        End Try

    End Sub
    Public Function executeKarnataka(ByVal cmd As SqlCommand, ByVal isCheck As Integer, ByVal statecode As Integer) As String
        Try
            Dim err_msg As String
            ' The timeout is 1000 seconds, which leaves room for the procedure to scan a whole
            ' reporting period.
            cmd.CommandTimeout = 1000
            cmd.CommandText = "Proc_Karnataka_Vatvalidation"
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            ' Dates are sent as yyyy-MM-dd text rather than as date values; the size argument of
            ' 20 exceeds the 10 characters this format produces.
            cmd.Parameters.Add("@FromDate", SqlDbType.VarChar, 20, 1).Value = Format(dtFrom, "yyyy-MM-dd")
            cmd.Parameters.Add("@ToDate", SqlDbType.VarChar, 20, 1).Value = Format(dtTo, "yyyy-MM-dd")
            cmd.Parameters.Add("@status", SqlDbType.Int, 1, 1).Value = statecode
            cmd.Parameters.Add("@is_check", SqlDbType.Int, 1, 1).Value = isCheck
            cmd.Parameters.Add("@DBName", SqlDbType.VarChar, 50, 1).Value = dbname
            ' @result is the only output, capped at 500 characters; its text becomes the
            ' function's return value.
            cmd.Parameters.Add("@result", SqlDbType.VarChar, 500)
            cmd.Parameters("@result").Direction = Data.ParameterDirection.Output
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()

            err_msg = cmd.Parameters("@result").Value.ToString
            cmd.Connection.Close()
            cmd.Parameters.Clear()

            Return err_msg
        Catch ex As Exception
            ' The connection is closed before rethrowing, but the parameters stay attached to the
            ' command on this path.
            cmd.Connection.Close()
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' OLE DB overload of the same call. It opens the connection only if it is not already open,
    ''' and it allows 100 seconds instead of 1000.
    ''' </summary>
    Public Function executeKarnataka(ByVal cmd As OleDbCommand, ByVal isCheck As Integer, ByVal statecode As Integer) As String
        Try
            Dim err_msg As String
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()

            cmd.CommandTimeout = 100
            cmd.CommandText = "Proc_Karnataka_Vatvalidation"
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            ' The OLE DB provider binds stored-procedure parameters by position rather than by
            ' name, so the order of these Add calls must follow the procedure's declared parameter
            ' order.
            cmd.Parameters.Add("@FromDate", OleDbType.VarChar, 20, 1).Value = Format(dtFrom, "yyyy-MM-dd")
            cmd.Parameters.Add("@ToDate", OleDbType.VarChar, 20, 1).Value = Format(dtTo, "yyyy-MM-dd")
            cmd.Parameters.Add("@status", OleDbType.Integer, 1, 1).Value = statecode
            cmd.Parameters.Add("@DBName", OleDbType.VarChar, 50, 1).Value = dbname
            cmd.Parameters.Add("@is_check", OleDbType.Integer, 1, 1).Value = isCheck
            ' The output buffer here is 1000 characters, double the SQL Server overload's.
            cmd.Parameters.Add("@result", OleDbType.VarChar, 1000)
            cmd.Parameters("@result").Direction = Data.ParameterDirection.Output


            cmd.ExecuteNonQuery()

            err_msg = cmd.Parameters("@result").Value.ToString
            cmd.Connection.Close()
            cmd.Parameters.Clear()

            Return err_msg
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
