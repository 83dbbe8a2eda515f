' Fills VAT report spreadsheets from INI mapping files, where each non-empty line names a target
' cell range after "##" and a value or expression after "$$". ConsolidatedVAT fills each mapped
' cell through GetConSolidateValue from the workbooks that CreateExcelObj prepares in Excelobj and
' oWBcon, either summing them or taking the first. It then saves and quits those workbooks.
' CommonVatReport resolves values from FormValues.xml through getXMLValue, evaluates arithmetic
' expressions with ProcessCommand, and writes the results to Excel or to a com.sun.star document
' depending on defExportType. Both methods share the form-level Excel and oDoc instances;
' CommonVatReport keeps them open after success and releases them on failure.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports Ionic.Zip
Imports System.Xml
Imports Newtonsoft.Json

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Workbook opened from xlsPath by ConsolidatedVAT; it is dropped after the save.
    ''' </summary>
    Private consolidatedVatBook As Object
    Private consolidatedVatSheet As Object


    ''' <summary>
    ''' CreateExcelObj must fill Excelobj and oWBcon before any INI line is read, because every cell
    ''' value is read from those workbooks. Cells are written only when defExportType is "E".
    ''' </summary>
    Sub ConsolidatedVAT(ByVal conSolVatFolder As String, ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, Optional ByVal stype As String = "")
        Dim inLine As String
        Dim tokens(), valueTokens(), typeTokens() As Object
        Dim Rang, Str, cellvl As String
        Dim itmp As Integer
        Rang = ""
        Str = ""
        cellvl = ""
        Dim strReader As StreamReader = Nothing
        Try
            CreateExcelObj(conSolVatFolder, shname, stype)
            consolidatedVatSheet = New Microsoft.Office.Interop.Excel.Worksheet
            Excel = New Microsoft.Office.Interop.Excel.Application
            Excel.Quit()
            ' The instance from CreateObject is the one that opens xlsPath and receives all writes
            ' below.
            Excel = CreateObject("Excel.Application")
            consolidatedVatBook = Excel.Workbooks.Open(xlsPath)
            Excel.Visible = False
            If defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            End If
            'Open the INI file and iteratively read each line of the INI file
            strReader = New StreamReader(iniPath)
            Do
                ' At end of file ReadLine returns Nothing, and Trim(Nothing) gives "", so that
                ' pass writes nothing and the Until test ends the loop.
                inLine = strReader.ReadLine()
                'Process an INI file line only if the line is not empty.
                If Trim(inLine) <> "" Then
                    ' Element 1 of each split is the text after the first delimiter:
                    ' "1##B5##$$x$$@@VC@@" gives Rang "B5", Str "x" and cellvl "VC". A line
                    ' missing one of the delimiters has no element 1 and raises, which lands in
                    ' Catch.
                    tokens = Split(inLine, "##")
                    valueTokens = Split(inLine, "$$")
                    typeTokens = Split(inLine, "@@")
                    'Read the range from the 2nd token in the INI file
                    If tokens(1) <> "" Then
                        Rang = tokens(1)
                    End If
                    If valueTokens(1) <> "" Then
                        Str = valueTokens(1)
                    End If
                    'Read the value from the 3rd token in the INI file
                    If typeTokens(1) <> "" Then
                        cellvl = typeTokens(1)
                    End If
                    'call the GetValue function to fetch data
                    If Not InStr(Str, ">>") = 0 And Not InStr(Str, "<<") = 0 Then
                        If defExportType = "E" Then
                            Excel.Range(Rang).Value = GetConSolidateValue(Rang, cellvl, shname)
                        End If
                    Else
                        If defExportType = "E" Then
                            Excel.Range(Rang).Value = GetConSolidateValue(Rang, cellvl, shname)
                        End If
                    End If
                End If
            Loop Until inLine Is Nothing
            'Close the ini file as all the data has been fetched from the INI file
            strReader.Close()
            'Save the generate retPath file with the data fetched
            If defExportType = "E" Then
                Excel.ActiveWorkbook.Save()
                consolidatedVatBook = Nothing
            End If
            Exit Sub

        Catch exception As Exception
            'If File found open, then close it
            If defExportType = "E" Then
                Excel.Quit()
            Else
                oDoc.Close(True)
            End If
            If strReader IsNot Nothing Then strReader.Close()
            ErrorHandler.WriteErrorLog(exception.Message, True, "frmMain", "ConsolidatedVAT", False, "")
        Finally
            ' Finally runs on success and on failure, quitting the source instances from index 1
            ' to UBound - 1 and dropping both arrays, so the next run needs CreateExcelObj again.
            For itmp = 1 To UBound(Excelobj) - 1
                Excelobj(itmp).Quit()
            Next
            Excelobj = Nothing
            oWBcon = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Reads the same range on sheet shname from Excelobj, indexes 1 through UBound(oWBcon) - 1.
    ''' For "VC" the values are added: sheets holding 10, 20 and 5 give 35, since sResult starts as
    ''' Nothing, which late-bound addition treats as zero. Any other contype returns the value at
    ''' index 1 only. The result is Nothing when the loop has no index to visit, and 0 after a
    ''' logged error.
    ''' </summary>
    Function GetConSolidateValue(ByVal range As String, ByVal contype As String, ByVal shname As String)
        Try
            Dim itmp As Integer
            Dim sResult As Object
            If contype = "VC" Then
                For itmp = 1 To UBound(oWBcon) - 1
                    If defExportType = "E" Then
                        Excelobj(itmp).Sheets(shname).Activate()
                        Excelobj(itmp).Visible = False
                    End If
                    sResult = sResult + Excelobj(itmp).Range(range).Value
                Next
                Return sResult
            Else
                For itmp = 1 To UBound(oWBcon) - 1
                    If defExportType = "E" Then
                        Excelobj(itmp).Sheets(shname).Activate()
                        Excelobj(itmp).Visible = False
                    End If
                    sResult = Excelobj(itmp).Range(range).Value
                    Exit For
                Next
                Return sResult
            End If
        Catch exception As Exception
            ErrorHandler.WriteErrorLog(exception.Message, True, "frmMain", "GetConSolidateValue", False, "")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' The file at xlsPath is opened only while the shared Excel or oDoc is Nothing. Later calls
    ''' write into sheet shname of the file already open, so xlsPath is then ignored.
    ''' </summary>
    Sub CommonVatReport(ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, ByVal formname As String)
        Dim inLine As String
        Dim rangeTokens(), valueTokens() As Object
        Dim r, strVal As String
        Dim j, sval, posStart, posEnd As Object
        Dim i As Double
        Dim compStr As String
        Dim strReader As StreamReader
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook
        Dim xSheet As Object
        r = ""
        strVal = ""
        xSheet = Nothing
        oWorksheet = Nothing
        If defExportType = "E" And Excel Is Nothing Then
            oWorksheet = New Microsoft.Office.Interop.Excel.Worksheet
            Excel = New Microsoft.Office.Interop.Excel.Application
            Excel.Quit()
            Excel = CreateObject("Excel.Application")
            oBook = Excel.Workbooks.Open(xlsPath)
            Excel.Visible = False
        ElseIf defExportType = "O" And oDoc Is Nothing Then
            Dim oServiceManager As Object
            Dim oDesktop As Object
            oServiceManager = CreateObject("com.sun.star.ServiceManager")
            oDesktop = oServiceManager.CreateInstance("com.sun.star.frame.Desktop")
            Dim oURL As String = ConvertToUrl(xlsPath)
            oDoc = oDesktop.loadComponentFromURL(oURL, "_default", 0, dummyArray())
            ' Hides the document window so the export runs without showing it.
            oDoc.getCurrentController().getFrame().getContainerWindow().setVisible(False)
        End If
        If defExportType = "E" Then
            Excel.Sheets(shname).Activate()
            Excel.Visible = False
        ElseIf defExportType = "O" Then
            xSheet = oDoc.getSheets().getByName(shname)
        End If
        Try
            ' If FormValues.xml is missing, cmn_xd keeps whatever it already holds.
            If FileIO.FileSystem.FileExists(apppath & "\FormValues.xml") Then
                cmn_xd.XmlResolver = Nothing
                cmn_xd.Load(apppath & "\FormValues.xml")
                cmn_nodlst = cmn_xd.SelectNodes("FORM200")
            End If
            strReader = New StreamReader(iniPath)
            Do
                inLine = strReader.ReadLine()
                'Process an INI file line only if the line is not empty.
                If Trim(inLine) <> "" Then
                    rangeTokens = Split(inLine, "##")
                    valueTokens = Split(inLine, "$$")
                    'Read the range from the 2nd token in the INI file 
                    If rangeTokens(1) <> "" Then
                        r = rangeTokens(1)
                    End If
                    'Read the value from the 3rd token in the INI file
                    If valueTokens(1) <> "" Then
                        strVal = valueTokens(1)
                    End If
                    'call the GetValue function to fetch data
                    If Not InStr(strVal, ">>") = 0 And Not InStr(strVal, "<<") = 0 Then
                        ' Each pass replaces the first marker, and every identical copy of it,
                        ' with Val of its XML value. With values "100" and "25", "<<A>>+<<B>>"
                        ' becomes "100+25". Val turns non-numeric text into 0, so no new markers
                        ' appear, and the loop ends once no "<<" remains.
                        While True
                            compStr = ""
                            sval = Trim(strVal)
                            posStart = InStr(1, sval, "<<")
                            If posStart <> 0 Then
                                posEnd = InStr(posStart, sval, ">>")
                                compStr = Mid(sval, posStart, posEnd - posStart)
                                compStr = Replace(compStr, "<<", "")
                                compStr = Replace(compStr, ">>", "")
                                strVal = Replace(strVal, "<<" & compStr & ">>", Val(getXMLValue(compStr)))
                            Else
                                Exit While
                            End If
                        End While

                        ' ProcessCommand turns the substituted text into a Double, which is
                        ' written in its string form.
                        i = ProcessCommand(strVal)
                        j = i.ToString
                        If defExportType = "E" Then
                            Excel.Range(r).Value = j

                        ElseIf defExportType = "O" Then
                            xSheet.getCellRangeByName(r).SetValue(j)
                        End If
                    Else
                        ' Without markers the value token is used as a single key, and its result
                        ' is written unchanged, through setString on the "O" path.
                        If defExportType = "E" Then
                            Excel.Range(r).Value = getXMLValue(strVal)
                        ElseIf defExportType = "O" Then
                            xSheet.getCellRangeByName(r).setString(getXMLValue(strVal))
                        End If
                    End If
                End If
            Loop Until inLine Is Nothing
            strReader.Close()
            ' On success the shared instance stays open and the INI file is kept, so the next call
            ' reuses the same workbook or document.
            If defExportType = "E" Then
                Excel.ActiveWorkbook.Save()
                oBook = Nothing
            ElseIf defExportType = "O" Then
                oDoc.store()
                xSheet = Nothing
            End If
        Catch exception As Exception
            ' The shared instance is released, so the next export starts a new one.
            If defExportType = "E" Then
                Excel.Quit()
                Excel = Nothing
            Else
                oDoc.Close(True)
                oDoc = Nothing
            End If
            Try
                strReader.Close()
                strReader = Nothing
            Catch exi As Exception
            End Try

            ' The INI file is deleted only on this failure path.
            If IO.File.Exists(iniPath) Then
                IO.File.Delete(iniPath)
            End If
            ' The log entry adds the form and sheet names so the failing mapping can be traced.
            ErrorHandler.WriteErrorLog(exception.Message + vbNewLine + formname + " \ " + shname, True, "frmMain", "CommonVATReport", False, "")
        End Try

    End Sub

End Class
