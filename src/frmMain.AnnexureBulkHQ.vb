Imports System
Imports System.Object
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Math
Imports VatGenRegistration
Imports VATGenerator.FileManager
Imports VATGenerator.ClsHQAppl
Imports VATGenerator.ExcelUtility
Imports VATGenerator.ErrorHandler

Imports Microsoft.Office.Interop
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private bulkHqBook As Object
    Private bulkHqSheet As Object

    ''VAT Annexure
    Public Sub CommonVatAnnexureBulkHQ(ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, ByVal formname As String)
        Dim query As String = ""
        Dim cntR, rowval As Long
        Dim fromRow, toRow As Long
        Dim strCVal() As String
        Dim sData() As String
        Dim colValue As Object
        Dim defColVal(100), defColName(100) As String
        Dim rsCom As New DataTable
        Dim rowpos As Object
        Dim colpos As Integer
        Dim DocServ As Object = Nothing
        Dim Desktop, xSheet As Object
        Dim inistrm, fillStrm As StreamReader ''for opening INI file
        Dim line As String
        Dim sUrl As String

        Dim dcolindx As Long = 0

        Try

            ''If document is excel call the common function
            ''After we finish our document call the same code for open office

            If CoMMonVariable.defExportType = "E" And Excel Is Nothing Then
                bulkHqSheet = New Microsoft.Office.Interop.Excel.Worksheet
                Excel = New Microsoft.Office.Interop.Excel.Application
                Excel.Quit()
                Excel = CreateObject("Excel.Application")
                bulkHqBook = Excel.Workbooks.Open(xlsPath)
                Excel.Visible = False
            ElseIf CoMMonVariable.defExportType = "O" Then
                DocServ = CreateObject("com.sun.star.ServiceManager")
                Desktop = DocServ.CreateInstance("com.sun.star.frame.Desktop")
                sUrl = ConvertToUrl(xlsPath)
                oDoc = Desktop.loadComponentFromURL(sUrl, "_default", 0, dummyArray())
                oDoc.getCurrentController().getFrame().getContainerWindow().setVisible(False)
            End If
            If CoMMonVariable.defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            ElseIf CoMMonVariable.defExportType = "O" Then
                xSheet = oDoc.getSheets().getByName(shname)
            End If

            ''Load the form values, then read the query from the INI file
            ''and write the data it returns into the sheet column by column.

            If FileIO.FileSystem.FileExists(CoMMonVariable.apppath & "\FormValues.xml") Then
                cmn_xd.Load(CoMMonVariable.apppath & "\FormValues.xml")
                cmn_nodlst = cmn_xd.SelectNodes("FORM200")
            End If

            ''values to be defined
            ''Open the settings file
            inistrm = New StreamReader(iniPath)
            Do
                line = inistrm.ReadLine()
                If Trim(line) <> "" Then
                    ''Get the current query
                    If InStr(line, "<QUERY>") Then
                        query = Replace(line, "<QUERY>", "")
                    End If
                    If InStr(line, "<START>") Then
                        ' The text after <START> is converted to a number. When several <START> or
                        ' <QUERY> lines appear, the last one wins.
                        fromRow = Replace(line, "<START>", "")
                    End If
                    toRow = fromRow
                End If
            Loop Until line Is Nothing
            inistrm.Close()

            ' A missing or blank <QUERY> ends the export before anything is written or saved.
            If Trim(query) = "" Then Exit Sub

            ' Dates are formatted with dteFormat and wrapped in sDateSpliter so the result can be
            ' dropped straight into the SQL text.
            query = Replace(query, "<<FROMDATE>>", CoMMonVariable.sDateSpliter & Microsoft.VisualBasic.Format(CoMMonVariable.dtFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter)
            query = Replace(query, "<<TODATE>>", CoMMonVariable.sDateSpliter & Microsoft.VisualBasic.Format(CoMMonVariable.dtTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter)


            ' Only product codes 3, 5 and 6 add a company filter. Every other code removes the
            ' placeholder.
            If CoMMonVariable.PRODUCTCODE = 3 Or CoMMonVariable.PRODUCTCODE = 5 Or CoMMonVariable.PRODUCTCODE = 6 Then
                query = Replace(query, "<<COMPID>>", " AND COMPID = '" & CoMMonVariable.iglbCompCode & "'")
            Else
                query = Replace(query, "<<COMPID>>", "")
            End If


            ''Gets the header column names and its respective column names from the INI
            ''file into an array, which are then used for writing to the corresponding
            ''header of the excel report

            fillStrm = New StreamReader(iniPath)
            rowpos = 1
            Do
                line = fillStrm.ReadLine()
                If Trim(line) <> "" Then
                    strCVal = Split(line, "##")
                    ' A mapping line holds both "##" and "$$". Without "$$", sData(1) does not
                    ' exist and the export drops to the error path.
                    sData = Split(line, "$$")
                    If InStr(line, "##") Then

                        ''Reading the redirect file
                        If strCVal(1) <> "" Then defColName(rowpos) = strCVal(1)
                        ' Slots start at 1 and the arrays stop at index 100, so at most 100
                        ' mapping lines fit.
                        If sData(1) <> "" Then defColVal(rowpos) = sData(1)
                        rowpos = rowpos + 1
                    End If
                End If
            Loop Until line Is Nothing
            fillStrm.Close()

            ''Fetches the data to populate as rows of the report

            rsCom = CoMMonVariable.SQLCONN.GetDataTable(query, Nothing)

            If rsCom.Rows.Count <> 0 Then
                pbMain.Visible = False
                PgAnneX.Visible = True
                ' rowpos is the mapping count plus one. For example, 4 mappings and 20 rows give a
                ' maximum of 110, which stays above the largest progress value of 4 × 20.
                PgAnneX.Maximum = (rowpos * rsCom.Rows.Count) + 10
            End If

            ''Writes the rows of the report column by column, using the column letter
            ''and the data column named for it in the ini file

            cntR = rsCom.Rows.Count

            Dim rPos As String = "A" & fromRow
            Dim rStartPos As String = "A" & (cntR + fromRow) - 1
            bulkHqCell = "A" & fromRow

            fillStrm = New StreamReader(iniPath)
            Dim rowcnt As Object = 1
            Do
                line = fillStrm.ReadLine()

                If Trim(line) <> "" Then
                    strCVal = Split(line, "##")
                    sData = Split(line, "$$")

                    If InStr(line, "##") Then

                        Dim sColName, sColval As String

                        sColName = ""
                        sColval = ""

                        If strCVal(1) <> "" Then sColName = strCVal(1)
                        If sData(1) <> "" Then sColval = sData(1)

                        ' The bounds are cntR and the column count, so the array is one larger
                        ' each way. Every column slot of a row holds the same value, and only the
                        ' first column fits the one-column target range.
                        Dim rValue(cntR, rsCom.Columns.Count) As Object

                        ''Data fetched as rows of the report is collected in an array and
                        ''written to the sheet column given by sColName in one range.

                        For rowval = 0 To cntR - 1
                            ' This keeps the form responsive and lets the progress bar repaint
                            ' during long fills.
                            My.Application.DoEvents()

                            ' rowcnt counts finished mappings, so progress advances by one row
                            ' count per column written.
                            PgAnneX.Value = rowcnt * cntR

                            bulkHqCell = sColName & fromRow
                            For colpos = 0 To ((rsCom.Columns.Count) - 1)
                                ''If the data for the row is determined to be static (INC), then
                                ''simple couter is used to produces the data, orelse column names
                                ''of the data fetched from database are used for populating the excel sheet
                                If sColval = "INC" Then
                                    ' Since toRow equals fromRow, this is rowval + 1. For example,
                                    ' 3 rows give 1, 2, 3.
                                    colValue = (fromRow - toRow) + rowval + 1
                                Else
                                    colValue = rsCom.Rows(rowval)(sColval)
                                End If
                                rValue(rowval, colpos) = colValue
                            Next
                        Next
                        rPos = sColName & fromRow
                        ' The range ends at fromRow + cntR - 1 because & binds looser than the
                        ' arithmetic. For example, column B, fromRow 5 and 3 rows give B5:B7.
                        rStartPos = sColName & (cntR + fromRow) - 1

                        Excel.Range(rPos & ":" & rStartPos).Value = rValue
                        rowcnt = rowcnt + 1
                    End If
                End If
            Loop Until line Is Nothing
            fillStrm.Close()


            PgAnneX.Maximum = (rowpos * rsCom.Rows.Count) + 10

            If CoMMonVariable.defExportType = "E" Then
                Excel.ActiveWorkbook.Save()
            ElseIf CoMMonVariable.defExportType = "O" Then
                oDoc.store()
                xSheet = Nothing
            End If
            pbMain.Visible = True
            PgAnneX.Visible = False
        Catch ex As Exception
            ' The shared instance is released, so the next export starts a new one.
            If CoMMonVariable.defExportType = "E" Then
                Excel.Quit()
                Excel = Nothing
            Else
                oDoc.Close(True)
                oDoc = Nothing
            End If
            Try
                inistrm.Close()
                fillStrm.Close()
                inistrm = Nothing
            Catch ex2 As Exception

            End Try
            ' When the export fails, the settings file is deleted after both readers are closed.
            If IO.File.Exists(iniPath) Then
                System.IO.File.Delete(iniPath)
            End If
            Call ErrorHandler.WriteErrorLog(ex.Message & vbCrLf & formname & " \ " & shname, True, "frmMain", "CommonVatAnnexureBulkHQ", False, "")
        Finally
        End Try
    End Sub


End Class
