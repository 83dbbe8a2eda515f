' Downloads VAT report data for a chosen VAT area, group and period from a head-office REST
' service into local SQL Server tables, then switches the main form into its centralized reporting
' view. The proceed handler checks HQ_VAT_Download_Dtl for a finished or in-progress download,
' starts a new request if needed, polls until the service reports the file downloaded, unzips it
' and loads each CSV into a table named after the file. Status rows move from Pending to
' Inprogress to SUCCESS, or to a failure status, while shared fields carry the request id, token
' and codes between steps. The month handler fills the date pickers that the proceed handler
' reads.
Imports System.Data.SqlClient

Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Convert
Imports Infragistics.Win.UltraWinGrid.ExcelExport
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Excel

Imports System.Math
Imports Newtonsoft.Json
Imports myjsonsamplecloud

Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole download in one pass and jumps back to getannexture to poll while the service
    ''' is still working.
    ''' </summary>
    Private Sub cmdproceed_Click(sender As Object, e As EventArgs) Handles cmdproceed.Click
        Try
            If cmbvatarea.Text = "" Or cmbgroup.Text = "" Then
                MsgBox("Please select the vatarea and Group name to proceed further", MsgBoxStyle.Information)
                Exit Sub
            End If
            getinterval()
            ' Inputs stay locked while the request runs, so the period and codes cannot change
            ' under it.
            cmbvatarea.Enabled = False
            cmbgroup.Enabled = False
            cmbhqmonth.Enabled = False
            dtphqfrom.Enabled = False
            dtphqto.Enabled = False
            cmdproceed.Enabled = False
            ' Item column 0 holds the code and column 1 the name. The codes go into the SQL
            ' without quotes, so they must be numeric.
            vatareacode = cmbvatarea.SelectedItem(0).ToString()
            groupcode = cmbgroup.SelectedItem(0).ToString()
            vatareaname = UCase(cmbvatarea.SelectedItem(1).ToString())
            groupareaname = UCase(cmbgroup.SelectedItem(1).ToString())

            ' Matches a SUCCESS row whose stored range covers the whole chosen period (stored from
            ' on or before the chosen from, stored to on or after the chosen to), so a stored
            ' month also satisfies a week inside it.
            If SQLCONN.GetValueFromTbl("select count(*) from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" & Format(dtphqfrom.Value, "yyyy-MM-dd") & "' and   hvdd_to_dt >='" & Format(dtphqto.Value, "yyyy-MM-dd") & "' and hvdd_group_id=" & groupcode & " and hvdd_vatarea_id=" & vatareacode & " and hvdd_download_status='SUCCESS'", True, Nothing, 30) <> 0 Then
                Dim strans As MsgBoxResult = MsgBox("The data for same vat area and mentioned period is already available. Do you want to download again? " & vbNewLine & "Click Yes to download data again" & vbNewLine & "Click No to proceed with the existing data available.", MsgBoxStyle.YesNo, "Vat Reporter")
                ' No keeps the tables already loaded
                ' and only shows the report panel. Yes falls through and downloads again.
                If strans = MsgBoxResult.No Then
                    ' Pending and Inprogress rows are cleared for every area, not only the chosen
                    ' one.
                    SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS in('pending','Inprogress')", True, Nothing, 30000)
                    label_visible()
                    pnldownload.Visible = False
                    pnlhqlogin.Visible = False
                    PANEL.Visible = True
                    Exit Sub
                End If
            End If
            ' An Inprogress row means a request was already sent. Its request id and token are
            ' reused, and control goes straight to polling without posting again.
            If SQLCONN.GetValueFromTbl("select count(*) from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" & Format(dtphqfrom.Value, "yyyy-MM-dd") & "' and   hvdd_to_dt >='" & Format(dtphqto.Value, "yyyy-MM-dd") & "' and hvdd_group_id=" & groupcode & " and hvdd_vatarea_id=" & vatareacode & " and hvdd_download_status='Inprogress'", True, Nothing, 30) <> 0 Then
                loginreqid = SQLCONN.GetValueFromTbl("select HVDD_REQ_ID from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" & Format(dtphqfrom.Value, "yyyy-MM-dd") & "' and   hvdd_to_dt >='" & Format(dtphqto.Value, "yyyy-MM-dd") & "' and hvdd_group_id=" & groupcode & " and hvdd_vatarea_id=" & vatareacode & " and hvdd_download_status='Inprogress'", True, Nothing, 30)
                loginauthtoken = SQLCONN.GetValueFromTbl("select HVDD_AUTH_TOKEN from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" & Format(dtphqfrom.Value, "yyyy-MM-dd") & "' and   hvdd_to_dt >='" & Format(dtphqto.Value, "yyyy-MM-dd") & "' and hvdd_group_id=" & groupcode & " and hvdd_vatarea_id=" & vatareacode & " and hvdd_download_status='Inprogress'", True, Nothing, 30)
            Else
                ' Only one Pending row exists at a time. The new row is keyed by dtpFrom/dtpTo in
                ' dd-MMM-yyyy, and every later UPDATE matches on exactly those values.
                SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='pending'", True, Nothing, 30000)
                SQLCONN.ExecuteQry("insert into HQ_VAT_Download_Dtl(HVDD_FROM_DT,HVDD_TO_DT,HVDD_GROUP_ID,HVDD_VATAREA_ID,HVDD_PROCESS_DT,HVDD_DOWNLOAD_STATUS,HVDD_File_Path) values('" & Format(dtpFrom.Value, "dd-MMM-yyyy") & "','" & Format(dtpTo.Value, "dd-MMM-yyyy") & "'," & groupcode & "," & vatareacode & ",getdate(),'Pending','')", True, Nothing, 30000)

                ' The body is a JSON array holding one object. The token and request id come from
                ' the shared login fields, not from the table.
                Dim sourcelst = New List(Of vatarea_details)
                Dim source As New vatarea_details
                source.AUTHTOKEN = loginauthtoken
                    source.REQUESTID = loginreqid
                    source.FROMDATE = Format(dtphqfrom.Value, "yyyy-MM-dd")
                    source.TODATE = Format(dtphqto.Value, "yyyy-MM-dd")
                    source.VATAREACODE = vatareacode
                    source.GROUPCODE = groupcode

                sourcelst.Add(source)

                Dim serialized_list As String = Newtonsoft.Json.JsonConvert.SerializeObject(sourcelst)

                ' WRequest returns the response body as text, which must parse as a JSON object
                ' carrying STATUS.
                Dim result As String = WRequest("http://" & hqurl & "/AlreLin_HQ/rest/vatreport/genannexture", serialized_list, "POST")

                Dim details As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(result)

                Dim stransaction_status As String = details("STATUS")
                If stransaction_status = "SUCCESS" Then
                    strshopname = details("OUTLET_NAME")
                    strshopaddr1 = details("ADDRESS1")
                    strshopaddr2 = details("ADDRESS2")
                    strshopaddr3 = details("ADDRESS3")
                    strshoptel = details("TELEPHONE")
                    strShopFAX = ""
                    strshopEmail = ""
                    strVATTIN = details("TIN_NUMBER")

                    SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='Inprogress'", True, Nothing, 30000)
                Else
                    ' FAILURE logs the message and ends the whole application. Any other status
                    ' leaves the sub with the inputs still disabled.
                    If stransaction_status = "FAILURE" Then
                        WriteErrorLog(details("MESSAGE"), True, "frmmain", "cmdprocess_click", True, "")
                        MsgBox(details("MESSAGE"), MsgBoxStyle.Critical)
                        End
                    End If
                    Exit Sub
                End If

            End If
getannexture:
            Dim gurl As String = "http://" & hqurl & "/AlreLin_HQ/rest/vatreport/getannexture?requestid=" & loginreqid & "&token=" & loginauthtoken & ""
            Dim result1 As String = WRequest(gurl, "", "GET")
            ' The timer is stopped and the flag reset before each reply is examined, so each wait
            ' starts fresh.
            Timer1.Stop()
            exitFlag = False

            ' Any reply containing PROGRESS, in any case, stores the request id and token on the
            ' row so a later Proceed can resume. It then shows the reply, pumps messages with
            ' DoEvents until exitFlag turns True, and polls again.
            If result1.ToUpper.Contains("PROGRESS") Then
                SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Inprogress',HVDD_REQ_ID=" & loginreqid & ",HVDD_AUTH_TOKEN='" & Replace(loginauthtoken, "'", "''") & "' WHERE HVDD_FROM_DT='" & Format(dtpFrom.Value, "dd-MMM-yyyy") & "' and HVDD_TO_DT='" & Format(dtpTo.Value, "dd-MMM-yyyy") & "' and HVDD_VATAREA_ID=" & vatareacode & " and HVDD_GROUP_ID=" & groupcode & "", True, Nothing, 30000)
                lblprogress.Text = result1
                Refresh()
                Me.Cursor = Cursors.WaitCursor
                Timer1.Interval = 100
                Timer1.Start()
                Do While exitFlag = False
                    Application.DoEvents()
                Loop
                GoTo getannexture
            End If
            ' "Failed" and "Downloaded" are exact, case-sensitive matches. Any other reply falls
            ' through with nothing done.
            If result1 = "Failed" Then
                MsgBox("File download Failed, please try again", MsgBoxStyle.Critical)
                SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Download Failed' WHERE HVDD_FROM_DT='" & Format(dtpFrom.Value, "dd-MMM-yyyy") & "' and HVDD_TO_DT='" & Format(dtpTo.Value, "dd-MMM-yyyy") & "' and HVDD_VATAREA_ID=" & vatareacode & " and HVDD_GROUP_ID=" & groupcode & "", True, Nothing, 30000)
                End
            ElseIf result1 = "Downloaded" Then


                Dim strzipfile, strzipfolderpath, strfilename As String
                ' The zip and its extraction folder share one name built from both dates as
                ' ddMMMyyyy_ddMMMyyyy under the common folder path.
                strzipfile = CoMMonVariable.folderpath & "\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy") & ".zip"
                If unzip(strzipfile, CoMMonVariable.folderpath & "\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy")) = False Then
                    MsgBox("Some problem in extracting the zip file which is downloaded from HQ, Please type to download again", MsgBoxStyle.Critical)
                    SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Extraction Failed' WHERE HVDD_FROM_DT='" & Format(dtpFrom.Value, "dd-MMM-yyyy") & "' and HVDD_TO_DT='" & Format(dtpTo.Value, "dd-MMM-yyyy") & "' and HVDD_VATAREA_ID=" & vatareacode & " and HVDD_GROUP_ID=" & groupcode & "", True, Nothing, 30000)
                    Exit Sub
                End If
                strzipfolderpath = CoMMonVariable.folderpath & "\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy")
                If FileIO.FileSystem.DirectoryExists(strzipfolderpath) Then
                    Dim file As String
                    ' Each extracted file becomes a table named after the file name minus ".csv".
                    ' An existing table of that name is dropped first, so a re-download replaces
                    ' the old data.
                    For Each file In FileIO.FileSystem.GetFiles(strzipfolderpath)

                        strfilename = Path.GetFileName(file)
                        Dim columnList As String
                        Using reader As New StreamReader("" & strzipfolderpath & "\" & strfilename & "")
                            ' Only the first line is read here. It holds the column definitions,
                            ' not data.
                            Dim line As String = reader.ReadLine
                            columnList = BuildColumnList(line)
                        End Using

                        SQLCONN.ExecuteQry("if exists (select * from sys.objects where name = '" & Replace(Replace(strfilename, ".csv", ""), "'", "''") & "' and type = 'u') drop table " & QuoteSqlName(Replace(strfilename, ".csv", "")) & "", True, Nothing, 30000)
                        SQLCONN.ExecuteQry("create table " & QuoteSqlName(Replace(strfilename, ".csv", "")) & " (" & columnList & ")", True, Nothing, 30000)

                        ' FIRSTROW = 2 skips that header line, and fields use the same ';$'
                        ' separator as the header. SQL Server itself opens the path, so the folder
                        ' must be reachable from the database server.
                        SQLCONN.ExecuteQry("BULK INSERT " & QuoteSqlName(Replace(strfilename, ".csv", "")) & " FROM '" & Replace(strzipfolderpath & "\" & strfilename, "'", "''") & "' WITH ( FIRSTROW = 2,FIELDTERMINATOR = ';$', ROWTERMINATOR = '\n',TABLOCK)", True, Nothing, 0)

                    Next

                End If
                ' Every vat_forms row gets the area name, and sState then reads back the newest
                ' row's value.
                SQLCONN.ExecuteQry("update vat_forms set vf_form_name='" & Replace(CoMMonVariable.vatareaname, "'", "''") & "'", True, Nothing, 30000)
                sState = SQLCONN.GetValueFromTbl("SELECT TOP 1 VF_FORM_NAME FROM VAT_FORMS ORDER BY VF_AUTOID DESC ", True, Nothing, 30)
                ' Old SUCCESS rows are deleted before this row is marked, so afterwards only the
                ' current period counts as already downloaded.
                SQLCONN.ExecuteQry("delete from HQ_VAT_Download_Dtl where HVDD_DOWNLOAD_STATUS='SUCCESS'", True, Nothing, 30000)
                SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='SUCCESS',HVDD_File_Path='" & Replace(strzipfile, "'", "''") & "' WHERE HVDD_FROM_DT='" & Format(dtpFrom.Value, "dd-MMM-yyyy") & "' and HVDD_TO_DT='" & Format(dtpTo.Value, "dd-MMM-yyyy") & "' and HVDD_VATAREA_ID=" & vatareacode & " and HVDD_GROUP_ID=" & groupcode & "", True, Nothing, 30000)
                SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='Inprogress'", True, Nothing, 30000)
                ' Seeds vat_register with each distinct tax percentage found in the loaded data.
                SQLCONN.GetDataTable("insert into vat_register (taxperc) select distinct taxpercentage from QryTaxRates", Nothing)
                Me.Cursor = Cursors.Arrow
                pnldownload.Visible = False
                pnlhqlogin.Visible = False
                LoadState()
                label_visible()
                PANEL.Visible = True
                Me.Refresh()
                Exit Sub

            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmmain", "cmdproceed_Click", False, "")
            ' The user is told, and can pick again and proceed once more.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Me.Cursor = Cursors.Arrow
            cmbvatarea.Enabled = True
            cmbgroup.Enabled = True
            cmbhqmonth.Enabled = True
            cmdproceed.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Maps the chosen month name to a date range and writes it into both picker pairs.
    ''' </summary>
    Private Sub cmbhqMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbhqmonth.SelectedIndexChanged
        Try
            Dim strfromdate, strtodate As String
            ' dictionary maps a month name to its number, with 0 meaning a manually entered range.
            ' A name missing from it throws, and the exception is logged.
            If dictionary.Item(cmbhqmonth.Text) <> 0 Then
                dtphqfrom.Enabled = False
                dtphqto.Enabled = False

                ' Months April to December belong to a financial year that starts in April. When
                ' today falls in January to March, those months take last year, so picking May in
                ' February gives May 01 to May 31 of the previous year.
                If dictionary.Item(cmbhqmonth.Text) > 3 Then
                    If Now.Date.Month > 3 Then
                        strfromdate = cmbhqmonth.Text & " 01, " & Now.Date.Year
                        strtodate = cmbhqmonth.Text & " " & NDays(dictionary.Item(cmbhqmonth.Text), Now.Date.Year) & ", " & Now.Date.Year
                    Else
                        strfromdate = cmbhqmonth.Text & " 01, " & Now.Date.Year - 1
                        strtodate = cmbhqmonth.Text & " " & NDays(dictionary.Item(cmbhqmonth.Text), Now.Date.Year) & ", " & Now.Date.Year - 1
                    End If
                Else
                    strfromdate = cmbhqmonth.Text & " 01, " & Now.Date.Year
                    strtodate = cmbhqmonth.Text & " " & NDays(dictionary.Item(cmbhqmonth.Text), Now.Date.Year) & ", " & Now.Date.Year
                End If
                ' Strings such as "May 01, <year>" are parsed. The hq pickers drive the existence
                ' checks, while dtpFrom/dtpTo key the status row, so both pairs must match.
                dtphqfrom.Value = DateTime.Parse(strfromdate)
                dtphqto.Value = DateTime.Parse(strtodate)
                dtpFrom.Value = DateTime.Parse(strfromdate)
                dtpTo.Value = DateTime.Parse(strtodate)
            ElseIf dictionary.Item(cmbhqmonth.Text) = 0 Then
                dtphqfrom.Refresh()
                dtphqto.Refresh()
                dtphqfrom.Enabled = True
                dtphqto.Enabled = True
                dtphqfrom.Value = Now.Date
                dtphqto.Value = Now.Date
                dtpFrom.Value = Now.Date
                dtpTo.Value = Now.Date
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmmain", "cmbhqMonth_SelectedIndexChanged", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]", keeping
    ''' a file-derived name a single identifier.
    ''' </summary>
    Private Shared Function QuoteSqlName(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Turns a header such as "NAME varchar;$AMT decimal(18,2)" into "[NAME] varchar(500),[AMT]
    ''' decimal(18,2)" for CREATE TABLE.
    ''' </summary>
    Private Shared Function BuildColumnList(ByVal header As String) As String
        ' An empty file gives Nothing and so an empty list, which makes the following CREATE TABLE
        ' fail into the caller's catch.
        If header Is Nothing Then Return ""
        Dim columns As New List(Of String)
        For Each field As String In header.Split(New String() {";$"}, StringSplitOptions.None)
            Dim part As String = Replace(field, "varchar", "varchar(500)").Trim()
            ' Each field must be a name without spaces, whitespace, and a type word with an
            ' optional (n), (max) or (p,s) size. Anything else throws instead of reaching the SQL
            ' text.
            Dim m As Match = Regex.Match(part, "^(\S+)\s+([A-Za-z][A-Za-z0-9_]*(?:\s*\(\s*(?:\d+|max)\s*(?:,\s*\d+\s*)?\))?)$", RegexOptions.IgnoreCase)
            If Not m.Success Then
                Throw New InvalidDataException("Unexpected column definition: " & part)
            End If
            columns.Add(QuoteSqlName(m.Groups(1).Value) & " " & m.Groups(2).Value)
        Next
        Return String.Join(",", columns.ToArray())
    End Function

    ''' <summary>
    ''' Hides the single-outlet date and month controls and relabels the header to show the chosen
    ''' VAT area and group names.
    ''' </summary>
    Private Function label_visible()
        Try
            cmbMonth.Visible = False
            dtpFrom.Visible = False
            dtpTo.Visible = False
            Label1.Visible = False
            Lable5.Visible = False
            Label6.Visible = False
            Label3.Visible = False
            Label19.Visible = True
            cmdVatSettings.Visible = False
            Label4.Text = "Vat Area Name :"
            Label2.Text = "Group Name     :"
            Label19.Text = "Centralized Vat Reporter"
            lblcountry.Left = 190
            Lblstate.Left = 190
            lblcountry.Text = vatareaname
            Lblstate.Text = groupareaname
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmmain", "label_visible", False, "")
        End Try
    End Function


End Class
