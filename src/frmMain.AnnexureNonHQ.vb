' Fills one sheet of a spreadsheet with rows from a SQL query, writing through the form's shared
' Excel instance or an OpenOffice/LibreOffice Calc document (oDoc), depending on defExportType.
' The mapping file is read twice: first for the query and start row, then for the pairs of column
' letter and field name. Each result row fills one sheet row, then a blank row is inserted below
' it, so template rows further down shift. On failure the shared instance is released, the mapping
' file is deleted and the error is logged.
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Written for the Export Excel
    Private annexureBook As Object
    Private annexureSheet As Object
    ''' <summary>
    ''' Holds the address of the cell being written, a column letter followed by the current row
    ''' number.
    ''' </summary>
    Private annexureCell As String

    Public Sub CommonVatAnnexureNONHQ(ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, ByVal formname As String)
        Dim reader As StreamReader
        Dim mappingReader As StreamReader
        Dim xSheet As Object
        Dim dt As New DataTable
        Dim ln As String
        Dim Query As String
        Dim tmpArr As String()
        Dim mFrmrow As Long
        Dim mTorow As Long
        Dim lstArr As String()
        Dim mcellvalue As Object
        Dim i As Integer
        Dim j As Object
        Dim mvalue As Object
        Dim oServiceManager As Object = Nothing
        Dim oDesktop As Object
        ' Mappings are stored from index 1 upward, with k counting them, so at most 100 fit; arra
        ' holds column letters and arrb holds field names or "INC".
        Dim arra(100) As String
        Dim arrb(100) As String
        Dim k As Object
        Dim oURL As String

        Try
            ' Excel opens the workbook only when no instance exists; otherwise the already open
            ' workbook is used, and its sheet shname is activated below.
            If defExportType = "E" And (Excel Is Nothing) Then
                annexureSheet = New Microsoft.Office.Interop.Excel.Worksheet
                Excel = New Microsoft.Office.Interop.Excel.Application
                Excel.Quit()
                Excel = CreateObject("Excel.Application")
                annexureBook = Excel.Workbooks.Open(xlsPath)
                Excel.Visible = False
            ElseIf defExportType = "O" Then
                oServiceManager = CreateObject("com.sun.star.ServiceManager")
                oDesktop = oServiceManager.CreateInstance("com.sun.star.frame.Desktop")
                ' loadComponentFromURL needs a URL rather than a file path, and the document's
                ' window is hidden so filling happens out of sight.
                oURL = ConvertToUrl(xlsPath)
                oDoc = oDesktop.loadComponentFromURL(oURL, "_default", 0, dummyArray())
                oDoc.getCurrentController().getFrame().getContainerWindow().setVisible(False)
            End If
            If defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            ElseIf defExportType = "O" Then
                xSheet = oDoc.getSheets().getByName(shname)
            End If
            If My.Computer.FileSystem.FileExists(apppath & "\FormValues.xml") Then
                cmn_xd.XmlResolver = Nothing
                cmn_xd.Load(apppath & "\FormValues.xml")
                cmn_nodlst = cmn_xd.SelectNodes("FORM200")
            End If
            reader = New StreamReader(iniPath)
            Dim querystring As String = ""
            ' ReadLine returns Nothing at end of file, and Trim treats that as empty, so the last
            ' pass of the loop does nothing. The line tagged <QUERY> gives the query and the line
            ' tagged <START> gives the first row to fill.
            Do
                ln = reader.ReadLine()
                If Trim(ln) <> "" Then
                    If InStr(ln, "<QUERY>") <> 0 Then
                        querystring = Replace(ln, "<QUERY>", "")
                    End If
                    If InStr(ln, "<START>") <> 0 Then
                        mFrmrow = Replace(ln, "<START>", "")
                    End If
                    ' mTorow keeps the start row so that "INC" can number rows: with a start of 5,
                    ' the third data row is row 7, giving 7 - 5 + 1 = 3.
                    mTorow = mFrmrow
                End If
            Loop While Not ln Is Nothing
            reader.Close()
            ' With no query the method returns without saving, and the opened document stays open.
            If Trim(querystring) = "" Then Return
            querystring = Replace(querystring, "<<FROMDATE>>", sDateSpliter & Format(dtFrom, dteFormat) & sDateSpliter)
            querystring = Replace(querystring, "<<TODATE>>", sDateSpliter & Format(dtTo, dteFormat) & sDateSpliter)

            ' Only product codes 3, 5 and 6 filter by company; for others the token is removed.
            If PRODUCTCODE = 3 Or PRODUCTCODE = 5 Or PRODUCTCODE = 6 Then
                querystring = Replace(querystring, "<<COMPID>>", " AND COMPID = '" & iglbCompCode & "'")
            Else
                querystring = Replace(querystring, "<<COMPID>>", "")
            End If
            mappingReader = New StreamReader(iniPath)
            k = 1
            ' For a line such as "##B##$$AMOUNT$$", the text between the first two "##" gives "B"
            ' and the text between the first two "$$" gives "AMOUNT". Lines without "##" are
            ' skipped. A "##" line without "$$" fails at tmpArr(1) and ends in the Catch.
            Do
                ln = mappingReader.ReadLine()
                If Trim(ln) <> "" Then
                    lstArr = Split(ln, "##")
                    tmpArr = Split(ln, "$$")
                    If InStr(ln, "##") <> 0 Then
                        If lstArr(1) = "" Then
                        Else

                            arra(k) = lstArr(1)
                        End If
                        If tmpArr(1) = "" Then
                        Else
                            arrb(k) = tmpArr(1)
                        End If
                        k = k + 1
                    End If
                End If
            Loop While Not ln Is Nothing
            mappingReader.Close()

            dt = SQLCONN.GetDataTable(querystring, Nothing)

            If dt.Rows.Count <> 0 Then
                pbMain.Visible = False
                PgAnneX.Visible = True
                ' A maximum of the row count plus 10 keeps Value, which is at most the count minus
                ' 1, within range.
                PgAnneX.Maximum = dt.Rows.Count + 10
            End If
            PgAnneX.Maximum = dt.Rows.Count + 10
            For i = 0 To dt.Rows.Count - 1
                My.Application.DoEvents()
                PgAnneX.Value = i
                For j = 1 To k - 1
                    annexureCell = arra(j) & mFrmrow

                    If arrb(j) = "INC" Then
                        mvalue = mFrmrow - mTorow + 1
                    Else
                        mvalue = dt.Rows(i)(arrb(j))
                    End If
                    If defExportType = "E" Then
                        Excel.Range(annexureCell).Value = mvalue

                    ElseIf defExportType = "O" Then

                        ' Calc needs numbers set as values and text set as strings, and a database
                        ' null is written as an empty string.
                        If IsNumeric(mvalue) Then
                            xSheet.getCellRangeByName(annexureCell).SetValue(mvalue)
                        Else
                            xSheet.getCellRangeByName(annexureCell).setString(IIf(IsDBNull(mvalue), "", mvalue))
                        End If

                    End If
                Next
                ' The next row is opened by inserting at the new row, so content below the filled
                ' block moves down rather than being overwritten.
                mFrmrow = mFrmrow + 1
                annexureCell = "A" & mFrmrow

                If defExportType = "E" Then
                    ' For Kerala and the sales/purchase invoice form (the workbook's name, after the
                    ' last "\"), Excel rows are overwritten in place.
                    If sState <> "KERALA" And Mid(xlsPath, InStrRev(xlsPath, "\") + 1).ToLower <> "sales_purchase_invoice.xls" Then
                        Excel.Range(annexureCell).EntireRow.Insert()
                    End If
                ElseIf defExportType = "O" Then
                    ' Calc counts rows from 0, so row mFrmrow has index mFrmrow - 1.
                    xSheet.Rows.insertByIndex(mFrmrow - 1, 1)
                End If
            Next

            If defExportType = "E" Then
                ' Both branches save but leave the document open.
                Excel.ActiveWorkbook.Save()
            ElseIf defExportType = "O" Then
                oDoc.store()
                xSheet = Nothing
            End If
            pbMain.Visible = True
            PgAnneX.Visible = False

        Catch ex As Exception
            ' The shared instance is released, so the caller saves nothing through it and the next
            ' export starts a new one.
            If defExportType = "E" Then
                If Excel IsNot Nothing Then Excel.Quit()
                Excel = Nothing
            Else
                If oDoc IsNot Nothing Then oDoc.Close(True)
                oDoc = Nothing
            End If

            Try
                ' Either reader may still be Nothing if the failure came before it was opened, and
                ' the inner Catch swallows the resulting exception.
                reader.Close()
                mappingReader.Close()
                reader = Nothing
            Catch exp As Exception
            End Try
            If File.Exists(iniPath) = True Then File.Delete(iniPath)
            ' The log entry adds the form and sheet names so the failing annexure can be
            ' identified.
            ErrorHandler.WriteErrorLog(ex.Message & vbNewLine & formname & " \ " & shname, True, "frmMain", "CommonVatAnnexureNONHQ", False, "")
        Finally
        End Try
    End Sub

End Class
