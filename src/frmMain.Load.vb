' Startup and main-screen handlers for a VAT forms tool. On load it prepares the database
' (creating it first in HQ mode), reads the current state, loads company details, fills the forms
' grid and picks a spreadsheet export type. LoadState, LoadTax and the click handlers read and
' write shared form-level values: SQLCONN, sState, DtForm, the shop detail strings and flgselect.
' SQLCONN must be set before LoadState and LoadTax run, and sState must be set before LoadState
' runs, because both methods query through SQLCONN and LoadState reads sState.
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Xml
Imports Infragistics.Excel
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets up the connection, state, company details and export type in a fixed order. LoadState
    ''' needs SQLCONN and sState. The export check must come before the final test that ends the
    ''' application.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim dtproduct As DataTable
        Dim iLoop As Integer

        ' In HQ mode dbname is fixed here. In the other path dbname is used as it already stands
        ' when this method starts.
        If is_hq = True Then
            Dim masterConn = New classConnection("master")
            dbname = "vatreportdb"
            ' The database and all of its objects are created only when sys.databases has no row
            ' with this name, so a later start skips the whole setup block.
            If (masterConn.GetValueFromTbl("select count(*) from sys.databases where name='" & dbname & "'", True, Nothing, 30) = 0) Then
                masterConn.ExecuteQry("create database " & dbname & "", True, Nothing, 30000)

                SQLCONN = New classConnection(dbname)
                SQLCONN.ExecuteQry("Create table HQ_VAT_Download_Dtl(HVDD_ID int IDENTITY(1,1) PRIMARY KEY,HVDD_FROM_DT DATETIME,HVDD_TO_DT DATETIME,HVDD_VATAREA_ID INT,HVDD_GROUP_ID INT,HVDD_PROCESS_DT DATETIME,HVDD_DOWNLOAD_STATUS VARCHAR(50),HVDD_File_Path VARCHAR(1000),HVDD_REQ_ID int,HVDD_AUTH_TOKEN varchar(max))", True, Nothing, 30000)
                SQLCONN.ExecuteQry("CREATE TABLE [dbo].[VAT_FORMS](" & vbTab & "[VF_CODE] [int] NULL," & vbTab & "[VF_FORM_NAME] [varchar](25) NULL,[VF_FORM_LOCATION] [varchar](255) NULL,[VF_AutoID] [int] IDENTITY(1,1) NOT NULL,[timeStamp] [timestamp] NOT NULL,[VF_COUNTRY] [varchar](50) NULL) ON [PRIMARY]", True, Nothing, 30000)
                ' Seeds a first VAT_FORMS row, so on a fresh HQ database the query below returns
                ' TAMILNADU and the settings dialog is not shown.
                SQLCONN.ExecuteQry("insert into [VAT_FORMS] (VF_CODE,VF_FORM_NAME,VF_FORM_LOCATION,VF_COUNTRY)values('','TAMILNADU','','INDIA')", True, Nothing, 30000)
                SQLCONN.ExecuteQry("CREATE TABLE [dbo].[VAT_REGISTER]([TAXPERC] [float] NULL,[timestamp] [timestamp] NULL,[TSID] [int] IDENTITY(1,1) NOT NULL)", True, Nothing, 30000)

                ' Creates a SQL scalar function that turns a datetime into text by a format
                ' keyword; for example 'YYYYMMDD' uses CONVERT style 112, and any keyword not
                ' listed returns 'Invalid format specified'.
                SQLCONN.ExecuteQry("CREATE FUNCTION [dbo].[FormatDateTime](@dt DATETIME,@format VARCHAR(16))RETURNS VARCHAR(64)AS BEGIN DECLARE @dtVC VARCHAR(64) SELECT @dtVC = CASE @format WHEN 'LONGDATE' THEN DATENAME(dw, @dt) + ',' + SPACE(1) + DATENAME(m, @dt) + SPACE(1) + CAST(DAY(@dt) AS VARCHAR(2)) + ',' + SPACE(1) + CAST(YEAR(@dt) AS CHAR(4)) WHEN 'LONGDATEANDTIME' THEN DATENAME(dw, @dt) + ',' + SPACE(1) + DATENAME(m, @dt) + SPACE(1) + CAST(DAY(@dt) AS VARCHAR(2)) + ',' + SPACE(1) + CAST(YEAR(@dt) AS CHAR(4)) + SPACE(1) + RIGHT(CONVERT(CHAR(20), @dt - CONVERT(DATETIME, CONVERT(CHAR(8), @dt, 112)), 22), 11)   WHEN 'SHORTDATE' THEN  LEFT(CONVERT(CHAR(19), @dt, 0), 11) WHEN 'SHORTDATEANDTIME' THEN  REPLACE(REPLACE(CONVERT(CHAR(19), @dt, 0),'AM', ' AM'), 'PM', ' PM') WHEN 'UNIXTIMESTAMP' THEN   CAST(DATEDIFF(SECOND, '19700101', @dt) AS VARCHAR(64)) WHEN 'YYYYMMDD' THEN  CONVERT(CHAR(8), @dt, 112) WHEN 'YYYY-MM-DD' THEN CONVERT(CHAR(10), @dt, 23) WHEN 'YYMMDD' THEN CONVERT(VARCHAR(8), @dt, 12) WHEN 'YY-MM-DD' THEN STUFF(STUFF(CONVERT(VARCHAR(8), @dt, 12),5, 0, '-'), 3, 0, '-')WHEN 'MMDDYY' THEN  REPLACE(CONVERT(CHAR(8), @dt, 10), '-', SPACE(0))   WHEN 'MM-DD-YY' THEN    CONVERT(CHAR(8), @dt, 10)  WHEN 'MM/DD/YY' THEN CONVERT(CHAR(8), @dt, 1) WHEN 'MM/DD/YYYY' THEN CONVERT(CHAR(10), @dt, 101) WHEN 'MM/YYYY' THEN STUFF(CONVERT(CHAR(2), @dt,1)+CONVERT(CHAR(4), @dt,102),3,0,'/') WHEN 'MM-YYYY' THEN STUFF(CONVERT(CHAR(2), @dt,1)+CONVERT(CHAR(4), @dt,102),3,0,'-') WHEN 'MM/YY' THEN STUFF(CONVERT(CHAR(2), @dt,1)+CONVERT(CHAR(2), @dt,12),3,0,'/')   WHEN 'MM-YY' THEN    STUFF(CONVERT(CHAR(2), @dt,1)+CONVERT(CHAR(2), @dt,12),3,0,'-')   WHEN 'DDMMYY' THEN     REPLACE(CONVERT(CHAR(8), @dt, 3), '/', SPACE(0))    WHEN 'DD-MM-YY' THEN    REPLACE(CONVERT(CHAR(8), @dt, 3), '/', '-')     WHEN 'DD/MM/YY' THEN CONVERT(CHAR(8), @dt, 3) WHEN 'DD/MM/YYYY' THEN CONVERT(CHAR(10), @dt, 103) WHEN 'HH:MM:SS 24' THEN CONVERT(CHAR(8), @dt, 8)  WHEN 'HH:MM 24' THEN  LEFT(CONVERT(VARCHAR(8), @dt, 8), 5)  WHEN 'HH:MM:SS 12' THEN LTRIM(RIGHT(CONVERT(VARCHAR(20), @dt, 22), 11)) WHEN 'HH:MM 12' THEN LTRIM(SUBSTRING(CONVERT(VARCHAR(20), @dt, 22), 10, 5)     + RIGHT(CONVERT(VARCHAR(20), @dt, 22), 3))       ELSE       'Invalid format specified'    END    RETURN @dtVC   END", True, Nothing, 30000)
                SQLCONN.ExecuteQry("create table dual (spl int)", True, Nothing, 30000)
            End If
            ' HQ users start at the login panel with focus in the user name box; the main and
            ' download panels stay hidden.
            PANEL.Visible = False
            pnldownload.Visible = False
            pnlhqlogin.Visible = True
            Me.ActiveControl = txthqusername
        Else
            pnlhqlogin.Visible = False
            pnldownload.Visible = False
            PANEL.Visible = True
        End If

        ' Reconnects to dbname in both modes, so every query below uses that database.
        SQLCONN = New classConnection(dbname)
        cmdExport.Enabled = True

        Dim dt As New DataTable

        Me.Text = "Vat forms & E-filling [ ver : 4166 ]"


        ' The row with the highest VF_AUTOID is the latest saved setting, and its form name is
        ' taken as the current state.
        dt = SQLCONN.GetDataTable("SELECT TOP 1 VF_FORM_NAME FROM VAT_FORMS ORDER BY VF_AUTOID DESC ", Nothing)
        If dt.Rows.Count <> 0 Then
            sState = dt.Rows(0).Item("VF_FORM_NAME")
        Else
            VatSettings.ShowDialog()
        End If
        ' Runs after sState is set or after the settings dialog closes, because the form list is
        ' read from a folder named after sState.
        LoadState()

        If sState = "KERALA" Then
            obj.set_Locale()
        End If

        ' Company details come from a different table for each PRODUCTCODE. Each loop copies every
        ' row into the same variables, so with several rows the last one wins.
        If PRODUCTCODE = 1 Then
            dtproduct = SQLCONN.GetDataTable("SELECT * From COMPANYMAST where cmpcode = '" & "C" & DECompany & "'", Nothing)

            For iLoop = 0 To dtproduct.Rows.Count - 1
                ' Backslashes and forward slashes are removed from the TIN.
                strVATTIN = Replace(Replace(dtproduct.Rows(iLoop)("GIRNO"), "\", ""), "/", "")
                strshopname = dtproduct.Rows(iLoop)("cname")
                strshopaddr1 = dtproduct.Rows(iLoop)("STREET")
                strshopaddr2 = dtproduct.Rows(iLoop)("Address")
                strshopaddr3 = dtproduct.Rows(iLoop)("Place")
                strshoptel = dtproduct.Rows(iLoop)("PHONE")
            Next
        ElseIf PRODUCTCODE = 6 Then
            dtproduct = SQLCONN.GetDataTable("select companyname,address1,address2,city,isnull(vattinno,'') vattinno,telephone,isnull(faxno,'') faxno from acccompanymaster where CompanyCode =" & iglbCompCode & " order by companycode", Nothing)
            For iLoop = 0 To dtproduct.Rows.Count - 1
                strshopname = dtproduct.Rows(iLoop)("companyname")
                strshopaddr1 = dtproduct.Rows(iLoop)("address1")
                strshopaddr2 = dtproduct.Rows(iLoop)("address2")
                strshopaddr3 = dtproduct.Rows(iLoop)("city")
                strshoptel = dtproduct.Rows(iLoop)("telephone")
                strShopFAX = dtproduct.Rows(iLoop)("faxno")
                strVATTIN = Replace(Replace(dtproduct.Rows(iLoop)("vattinno"), "\", ""), "/", "")
            Next
        ElseIf PRODUCTCODE = 7 Then
            ' Product 7 runs no query; it only clears the fax and email values.
            strShopFAX = ""
            strshopEmail = ""
        Else
            dtproduct = SQLCONN.GetDataTable("SELECT MSM_SHOP_NAME,isnull(msm_shop_addr1,'') msm_shop_addr1 ,isnull(msm_shop_addr2,'') msm_shop_addr2 , isnull(msm_shop_addr3,'') msm_shop_addr3 , isnull(msm_shop_tel,'') msm_shop_tel,isnull(MSM_SHOP_FAX_NO,'') MSM_SHOP_FAX_NO,isnull(MSM_VAT_TIN,'') MSM_VAT_TIN From med_shop_mast where MSM_COMP_ID=" & iglbCompCode & " order by tsid ", Nothing)

            For iLoop = 0 To dtproduct.Rows.Count - 1
                ' The shop name is stored encoded and is passed through fndecript; the other
                ' columns are used as read, with isnull turning nulls into empty strings.
                strshopname = fndecript(dtproduct.Rows(iLoop)("MSM_SHOP_NAME"), "DECRYPTION_KEY")
                strshopaddr1 = dtproduct.Rows(iLoop)("msm_shop_addr1")
                strshopaddr2 = dtproduct.Rows(iLoop)("msm_shop_addr2")
                strshopaddr3 = dtproduct.Rows(iLoop)("msm_shop_addr3")
                strshoptel = dtproduct.Rows(iLoop)("msm_shop_tel")

                strShopFAX = dtproduct.Rows(iLoop)("MSM_SHOP_FAX_NO")
                strVATTIN = Replace(Replace(dtproduct.Rows(iLoop)("MSM_VAT_TIN"), "\", ""), "/", "")
            Next
        End If

        toolTip.SetToolTip(picVat, "Shortcut for VAT forms expoler")
        toolTip.SetToolTip(picWebSite, "click here to visit " & sState & " government web site")
        toolTip.SetToolTip(cmdVatSettings, "Configure Country and State details")
        toolTip.SetToolTip(DtGrid, "Double click Header columns to select all forms")

        ' Excel is checked after the other office suite, so when both are present defExportType
        ' ends as "E".
        isOpenOfficeInstalled = IsOOinstalled()
        If isOpenOfficeInstalled = True Then
            defExportType = "O"
        End If

        ISExcelInsatlled = isInstalled()
        If ISExcelInsatlled = True Then
            defExportType = "E"
        End If


        defMain()
        LoadMonthCombo()
        LoadTax()
        ' With neither spreadsheet program found, the user is told, the download page is opened,
        ' and End stops the application.
        If ISExcelInsatlled = False And isOpenOfficeInstalled = False Then
            MsgBox("To create VAT forms you have to install either Microsoft EXCEL or Open Office.CALC software!" + vbNewLine +
                   "Please download Openoffice.CALC FREE software from below link. Click ok to download the Openoffice." + vbNewLine +
                   "http://openoffice.mirrorbrain.org/files/stable/3.3.0/OOo_3.3.0_Win_x86_install-wJRE_en-US.exe", MsgBoxStyle.Information)
            Process.Start("http://openoffice.mirrorbrain.org/files/stable/3.3.0/OOo_3.3.0_Win_x86_install-wJRE_en-US.exe")
            End
        End If

        If is_consolidated = True Then
            CmdConsolidate.Visible = True
        Else
            CmdConsolidate.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds vat_register as a distinct list of tax rates: from QryTaxRates for products 3, 5
    ''' and 6, from TAX for product 1. Any other code leaves the table as it is. Errors are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub LoadTax()
        Dim Dt As New DataTable
        Try

            If PRODUCTCODE = 5 Or PRODUCTCODE = 3 Or PRODUCTCODE = 6 Then
                Dt = SQLCONN.GetDataTable("Delete from vat_register", Nothing)

                Dt = SQLCONN.GetDataTable("insert into vat_register (taxperc) select distinct taxpercentage from QryTaxRates", Nothing)

            ElseIf PRODUCTCODE = 1 Then

                Dt = SQLCONN.GetDataTable("Delete from vat_register", Nothing)
                Dt = SQLCONN.GetDataTable("insert into vat_register (taxperc) SELECT distinct st FROM TAX", Nothing)

            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "LoadTax", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the Excel.Application ProgID under HKEY_CLASSES_ROOT; the key is present only when
    ''' Excel is registered. The key is closed once found.
    ''' </summary>
    Function isInstalled()
        Dim ClassRoot As Microsoft.Win32.RegistryKey
        Dim mainSubKey As Microsoft.Win32.RegistryKey
        Dim regPath As String = "Excel.Application"
        ClassRoot = Microsoft.Win32.Registry.ClassesRoot
        mainSubKey = ClassRoot.OpenSubKey(regPath)

        If mainSubKey Is Nothing Then
            Return False
        Else
            mainSubKey.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Tries to create the suite's COM service manager by late binding. Any exception counts as not
    ''' installed, and the reference is released in Finally.
    ''' </summary>
    Function IsOOinstalled() As Boolean
        Dim objServicemanager
        Try

            objServicemanager = CreateObject("com.sun.star.ServiceManager")
            Return True

        Catch ex As Exception
            Return False
        Finally
            objServicemanager = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills DtForm with one row per form file in Forms\&lt;sState&gt; under the application
    ''' folder, binds it to DtGrid, then sets the country and state labels. A missing folder throws,
    ''' is logged, and leaves the grid unbound.
    ''' </summary>
    Public Sub LoadState()
        DtForm = New DataTable
        Dim strCountry As String
        Try
            Dim LoopCount As Integer
            LoopCount = 0

            ' The columns are untyped, so Select holds the text "False" rather than a Boolean.
            DtForm.Columns.Add("Select")
            DtForm.Columns.Add("FormName")
            DtForm.Columns.Add("Type")

            Dim GOVDirectory As New DirectoryInfo(My.Application.Info.DirectoryPath + "\Forms\" & sState)

            Dim Govfiles() As FileInfo = GOVDirectory.GetFiles("*.*")
            Dim fileObject As FileInfo

            For Each fileObject In Govfiles

                ' Works as an If: a name containing ".ini" in any case is skipped, and any other
                ' file adds exactly one row before Exit While.
                While Not fileObject.Name.ToLower.Contains(".ini")

                    LoopCount = LoopCount + 1
                    Dtrw = DtForm.NewRow()
                    If InStr(fileObject.Name, ".ini") <> 0 Then
                        Dtrw.Item(1) = Replace(fileObject.Name, ".ini", ".xls")
                    ElseIf InStr(fileObject.Name, ".INI") <> 0 Then
                        Dtrw.Item(1) = Replace(fileObject.Name, ".INI", ".xls")
                    Else
                        Dtrw.Item(1) = Replace(fileObject.Name, ".ini", ".xls")
                    End If
                    ' The type is chosen by where the name contains ANNEX_ or EF_, checked in that
                    ' order; all other files count as plain VAT forms.
                    If InStr(fileObject.Name, "ANNEX_") <> 0 Then
                        Dtrw.Item(2) = "Vat Forms Annextures"
                    ElseIf InStr(fileObject.Name, "EF_") <> 0 Then
                        Dtrw.Item(2) = "E filling formats"
                    Else
                        Dtrw.Item(2) = "Vat Forms"
                    End If

                    Dtrw.Item(0) = "False"
                    DtForm.Rows.Add(Dtrw)
                    Exit While
                End While
            Next

            DtGrid.DataSource = DtForm

            ' Only the first VF_COUNTRY value returned is used, and a null becomes an empty
            ' string.
            strCountry = SQLCONN.GetValueFromTbl("SELECT isnull(VF_COUNTRY,'') FROM vat_forms", True, Nothing, 30)

            If sState <> "" And strCountry <> "" Then
                Label2.Visible = True
                Label4.Visible = True
                lblcountry.Visible = True
                Lblstate.Visible = True
                ' For AUSTRALIA or PNG the state labels are hidden and only the country is shown.
                ' Other countries show both state and country.
                If strCountry = "AUSTRALIA" Or strCountry = "PNG" Then

                    If Label2.Visible = True Then
                        Label2.Visible = False
                    End If
                    If Lblstate.Visible = True Then
                        Lblstate.Visible = False
                    End If
                    lblcountry.Text = " " & strCountry & " "
                Else
                    Lblstate.Text = " " & sState & " "
                    lblcountry.Text = " " & strCountry & " "
                End If
            Else
                Label2.Visible = False
                Label4.Visible = False
                lblcountry.Visible = False
                Lblstate.Visible = False
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "LoadState", False, "")
        End Try


    End Sub

    ''' <summary>
    ''' Opens the government web site for the current state. It reads VAT_Config.XML, scans the
    ''' children of the first CONFIG/VAT node, compares each child's second element with sState, and
    ''' starts the third element as a URL. Errors are logged.
    ''' </summary>
    Private Sub lblGovt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Govt_Url As String
        Dim XmlNode As XmlNode
        Dim xmlnodelist As XmlNodeList
        Dim xmlDoc As New XmlDocument()

        Try
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath + "\VAT_Config.XML") Then

                ' With no resolver set, the load does not fetch external resources named in the
                ' file.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(My.Application.Info.DirectoryPath + "\VAT_Config.XML")

                xmlnodelist = xmlDoc.SelectNodes("CONFIG/VAT")

                ' If CONFIG/VAT is absent, Item(0) is Nothing and the loop throws. The error is
                ' caught and logged.
                For Each XmlNode In xmlnodelist.Item(0).ChildNodes
                    If sState = XmlNode.ChildNodes.Item(1).InnerText Then
                        Govt_Url = XmlNode.ChildNodes.Item(2).InnerText
                        System.Diagnostics.Process.Start(Govt_Url)
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "lblGovt_Click", False, "")
        End Try

    End Sub

    Private Sub cmdClose_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        ' End stops the whole process after the form is disposed, not only this window.
        Me.Dispose()
        End
    End Sub

    Private Sub cmdVatsummary_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVatsummary.Click

        ' The date range is copied into shared fields before createVatsummary runs.
        dtFrom = dtpFrom.Value
        dtTo = dtpTo.Value
        createVatsummary()
        ' Lets pending window messages run before the modal summary dialog opens.
        My.Application.DoEvents()

        frmVatSummary.ShowDialog()

    End Sub

    Private Sub cmdVatSettings_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVatSettings.Click
        VatSettings.ShowDialog()
        ' The tooltip is rebuilt after the dialog so it names the current sState.
        toolTip.SetToolTip(picWebSite, "click here to visit " & sState & " government web site")
    End Sub

    Private Sub lblopen_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The folder is created first so Explorer always opens an existing path.
        If System.IO.Directory.Exists(sDefPath) = False Then
            System.IO.Directory.CreateDirectory(sDefPath)
        End If
        Process.Start("explorer.exe", sDefPath)
    End Sub


    Private Sub lblGovt_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Govt_Url As String
        Dim XmlNode As XmlNode
        Dim xmlnodelist As XmlNodeList
        Dim xmlDoc As New XmlDocument()
        Try
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath + "\VAT_Config.XML") Then

                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(My.Application.Info.DirectoryPath + "\VAT_Config.XML")

                xmlnodelist = xmlDoc.SelectNodes("CONFIG/VAT")

                For Each XmlNode In xmlnodelist.Item(0).ChildNodes
                    If sState = XmlNode.ChildNodes.Item(1).InnerText Then
                        Govt_Url = XmlNode.ChildNodes.Item(2).InnerText
                        System.Diagnostics.Process.Start(Govt_Url)
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "lblGovt_Click_1", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Enables export as soon as any row is ticked. It never disables the button.
    ''' </summary>
    Private Sub DtGrid_ClickCell(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.ClickCellEventArgs) Handles DtGrid.ClickCell
        Dim U As Infragistics.Win.UltraWinGrid.UltraGridRow
        For Each U In DtGrid.Rows
            If U.Cells("Select").Value = True Then
                cmdExport.Enabled = True
                Exit For
            End If
        Next

    End Sub


    ''' <summary>
    ''' flgselect records whether the last double-click selected all rows. Starting from False, the
    ''' first double-click ticks every row and sets it True, and the next clears every row and sets
    ''' it False.
    ''' </summary>
    Private Sub DtGrid_DoubleClickHeader(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickHeaderEventArgs) Handles DtGrid.DoubleClickHeader

        Dim U As Infragistics.Win.UltraWinGrid.UltraGridRow
        For Each U In DtGrid.Rows
            If flgselect = True Then
                U.Cells("Select").Value = False
            Else
                U.Cells("Select").Value = True
            End If
        Next

        If flgselect = True Then
            flgselect = False
        Else
            flgselect = True
        End If
    End Sub

End Class
