' Merges the rows of every workbook in a folder into one target spreadsheet, driven by a tagged
' INI file. CreateExcelObj first opens each folder file in its own hidden Excel instance, filling
' the shared Excelobj and oWBcon arrays from index 1. ConsolidatedVatAnnexure then opens the
' target either through Excel or through the com.sun.star service manager, depending on
' defExportType. The INI supplies the target sheet, the first data row and a column map, and each
' source's rows are appended in turn, with a fresh row inserted after each one. ConvertToLetter
' turns header column numbers into letters when sType is EF, and the Finally block quits every
' source instance.
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Late-bound workbook opened from xlsPath when exporting through Excel.
    ''' </summary>
    Dim consolidatedAnnexureBook
    ''' <summary>
    ''' Last A1-style address built while copying; it serves both as the source cell and as the
    ''' insertion point for new rows.
    ''' </summary>
    Dim consolidatedAnnexureCell As String

    Public Sub ConsolidatedVatAnnexure(ByVal conSolVatFolder As String, ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, Optional ByVal sType As String = "")
        Dim QUERY As String = ""
        Dim Final_str() As String
        Dim QUERY_FLD(100) As String
        Dim action_type(100) As String
        Dim rowstart As Long, RowStoreStart As Long
        Dim conVAT As New DataTable
        Dim rowEND, row As Long
        Dim Value As Object
        Dim oURL As String
        Dim iLoop As Integer
        Dim xSheet As Object
        Dim oDesktop As Object, oServiceManager As Object
        Dim ReadINI As StreamReader
        Dim Line As String
        Try
            ' Must run first: it fills Excelobj and oWBcon, whose upper bound later drives the
            ' per-file loop and the Finally cleanup.
            CreateExcelObj(conSolVatFolder, shname, sType)

            ' EF mode discards any existing target instance so that a new Excel is started on
            ' xlsPath below.
            If sType = "EF" Then Excel = Nothing

            If defExportType = "E" And Excel Is Nothing Then
                consolidatedAnnexureSheet = New Microsoft.Office.Interop.Excel.Worksheet
                Excel = New Microsoft.Office.Interop.Excel.Application
                Excel.Quit()
                Excel = CreateObject("Excel.Application")
                consolidatedAnnexureBook = Excel.Workbooks.Open(xlsPath)
                Excel.Visible = False
            ElseIf defExportType = "O" And oServiceManager Is Nothing Then
                oServiceManager = CreateObject("com.sun.star.ServiceManager")
                oDesktop = oServiceManager.CreateInstance("com.sun.star.frame.Desktop")
                oURL = ConvertToUrl(xlsPath)
                ' dummyArray supplies the empty argument list the load call expects; the document
                ' is then hidden.
                oDoc = oDesktop.loadComponentFromURL(oURL, "_default", 0, dummyArray())
                oDoc.getCurrentController().getFrame().getContainerWindow.setVisible(False)
            End If
            ReadINI = New StreamReader(iniPath)
            ' First INI pass reads the tagged settings, and the last <QUERY>, <START> or <SNAME>
            ' line wins. At end of file ReadLine gives Nothing, Trim turns it into an empty
            ' string, and Continue Do jumps to the Loop While test, which ends the loop.
            Do
                Line = ReadINI.ReadLine
                If Trim(Line) = "" Then Continue Do
                If InStr(Line, "<QUERY>") Then
                    QUERY = Replace(Line, "<QUERY>", "")
                End If
                If InStr(Line, "<START>") Then
                    ' The text after the tag is converted implicitly to Long, so a non-numeric
                    ' value raises and lands in the Catch.
                    rowstart = Replace(Line, "<START>", "")
                End If
                If InStr(Line, "<SNAME>") Then
                    shname = Replace(Line, "<SNAME>", "")
                End If
                ' RowStoreStart keeps the first data row fixed: rowstart later advances as the
                ' target grows, while every source is read from RowStoreStart.
                RowStoreStart = rowstart
            Loop While Line IsNot Nothing
            If defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            ElseIf defExportType = "O" Then
                xSheet = oDoc.getSheets().getByName(shname)
            End If
            ReadINI.Close()
            ' An empty QUERY means there is nothing to copy; the Finally block still quits the
            ' source instances after Exit Sub.
            If Trim(QUERY) = "" Then
                '--------------- GENERATE XL WITH ONLY HEADER --------------------------

                Excel.Quit()
                Excel = Nothing
                Exit Sub
            End If

            ' Second pass builds the column map: on each line containing ##, the text after the
            ' first ## (up to any next ##) is a column letter and the text after $$ is an action,
            ' both stored at index k from 1, so k ends one past the last mapped column.
            Dim ReadINI2 As StreamReader = New StreamReader(iniPath)

            Dim k As Object = 1
            Dim Query_Fld1() As String
            Do
                Line = ReadINI2.ReadLine
                If Trim(Line) = "" Then Continue Do
                Final_str = Split(Line, "##")
                Query_Fld1 = Split(Line, "$$")

                If InStr(Line, "##") Then
                    If Final_str(1) <> "" Then
                        QUERY_FLD(k) = Final_str(1)
                    End If
                    If Query_Fld1(1) <> "" Then
                        action_type(k) = Query_Fld1(1)
                    End If
                    k = k + 1
                End If
            Loop While Line IsNot Nothing
            ReadINI2.Close()

            ' UBound(oWBcon) is one past the file count because CreateExcelObj sizes the arrays to
            ' i + 1, so with three files UBound is 4 and iLoop runs 1 to 3, visiting each opened
            ' source once.
            For iLoop = 1 To UBound(oWBcon) - 1
                ' rowEND becomes the last row of the unbroken run of non-empty cells in column A,
                ' starting at RowStoreStart; 0 when that cell is empty.
                rowEND = 0
                For row = RowStoreStart To Excelobj(iLoop).Rows.Count - 1
                    If Excelobj(iLoop).Range("A" & row).Value <> Nothing Then
                        rowEND = row
                    Else
                        Exit For
                    End If
                Next

                ' In EF mode the INI column map is replaced by every header column in row 1 up to
                ' the first blank, so headers in A to C give the map A, B, C and k ends at 4.
                If sType = "EF" Then
                    ReDim QUERY_FLD(100)
                    k = 1
                    For icol = 1 To Excelobj(iLoop).Columns.Count - 1
                        If Excelobj(iLoop).Cells(1, icol).value <> "" Then
                            QUERY_FLD(icol) = ConvertToLetter(icol)
                            k = k + 1
                        Else
                            Exit For
                        End If
                    Next
                End If

                For row = RowStoreStart To rowEND
                    My.Application.DoEvents()
                    For fld = 1 To k - 1
                        consolidatedAnnexureCell = QUERY_FLD(fld) & row

                        ' INC columns get a running serial instead of source data. Because
                        ' rowstart is never reset between sources, numbering continues across
                        ' files: with RowStoreStart 5 and three rows in the first file, the second
                        ' file's first row goes to row 8 with serial 4.
                        If action_type(fld) = "INC" Then
                            Value = (rowstart - RowStoreStart) + 1
                        Else
                            Value = Excelobj(iLoop).Range(consolidatedAnnexureCell).Value
                        End If


                        If defExportType = "E" Then
                            Excel.Range(QUERY_FLD(fld) & rowstart).Value = Value

                        ElseIf defExportType = "O" Then

                            If IsNumeric(Value) Then
                                xSheet.getCellRangeByName(consolidatedAnnexureCell).SetValue(Value)
                            Else
                                xSheet.getCellRangeByName(consolidatedAnnexureCell).setString(IIf(IsDBNull(Value), "", Value))
                            End If
                        End If
                    Next
                    ' Advancing rowstart and then inserting a row at the new position keeps an
                    ' empty row below the written data and pushes anything under it down.
                    rowstart = rowstart + 1

                    consolidatedAnnexureCell = "A" & rowstart

                    If defExportType = "E" Then
                        Excel.Range(consolidatedAnnexureCell).EntireRow.Insert()
                    ElseIf defExportType = "O" Then
                        xSheet.Rows.insertByIndex(rowstart, 1)
                    End If
                Next
            Next

            ' The Excel target is saved and closed only in EF mode; the other branch stores and
            ' closes the office document.
            If sType = "EF" And defExportType = "E" And Excel IsNot Nothing Then
                Excel.ActiveWorkbook.Save()
                Excel.Quit()
                Excel = Nothing
            ElseIf defExportType = "O" And oDoc IsNot Nothing Then
                '------- to store the value while open
                oDoc.store()
                oDoc.Close(True)
                xSheet = Nothing
                oDoc = Nothing
            End If
            pbMain.Visible = True
            PgAnneX.Visible = False

            Exit Sub

        Catch ex As Exception
            ' Closes whichever target is open, then the INI reader, and deletes the INI file
            ' before logging the message.
            If defExportType = "E" Then ''--------FOR EXCEL EXPORT
                Excel.Quit()
            Else
                oDoc.Close(True)
            End If

            Try
                ReadINI.Close()
                ReadINI = Nothing
            Catch exClose As Exception

            End Try
            If File.Exists(iniPath) Then File.Delete(iniPath)

            WriteErrorLog(ex.Message, True, "frmMain", "ConsodidatedVatAnnexure", False, "")
        Finally

            ' Runs on success, on failure and on both Exit Sub paths, quitting every source Excel
            ' instance and clearing the shared arrays so the next call starts empty.
            For iLoop = 1 To UBound(Excelobj) - 1
                Excelobj(iLoop).Quit()
                Excelobj(iLoop) = Nothing
                oWBcon(iLoop) = Nothing
            Next
            Excelobj = Nothing
            oWBcon = Nothing


        End Try

    End Sub

    ''' <summary>
    ''' Maps a 1-based column number to letters in base 26 with no zero digit. For 28, iAlpha is
    ''' Int(27/26) = 1 and the remainder is 2, giving AB; for 26, iAlpha is 0 and the remainder is
    ''' 26, giving Z. The two-letter form reaches 702 (ZZ).
    ''' </summary>
    Public Function ConvertToLetter(ByVal iCol As Integer) As String
        Dim iAlpha As Integer
        Dim iRemainder As Integer
        iAlpha = Int((iCol - 1) / 26)
        iRemainder = iCol - (iAlpha * 26)
        If iAlpha > 0 Then
            ConvertToLetter = Chr(iAlpha + 64)
        End If
        If iRemainder > 0 Then
            ConvertToLetter = ConvertToLetter & Chr(iRemainder + 64)
        End If
    End Function

    ''' <summary>
    ''' Returns a zero-length Object array, since Dim args(-1) declares an array with no elements.
    ''' </summary>
    Public Function dummyArray() As Object
        Dim args(-1) As Object
        dummyArray = args
    End Function
    ''' <summary>
    ''' Each file in the folder gets its own index from 1. ReDim Preserve grows the three arrays to
    ''' i + 1, so slot i exists and one spare slot follows, which the callers' UBound - 1 loops rely
    ''' on. Outside EF mode the named sheet is activated in each source so that later Range calls
    ''' read it.
    ''' </summary>
    Public Sub CreateExcelObj(ByVal consolfolder As String, ByVal shname As String, Optional ByVal stype As String = "")
        Dim dinfo As IO.DirectoryInfo = New IO.DirectoryInfo(consolfolder)
        Dim flist As IO.FileInfo() = dinfo.GetFiles()
        Dim file As IO.FileInfo
        Dim i As Integer
        For Each file In flist
            i = i + 1
            ReDim Preserve oWBcon(i + 1)
            ReDim Preserve Excelobj(i + 1)
            ReDim Preserve EXSheetcon(i + 1)

            If defExportType = "E" And Excelobj(i) Is Nothing Then
                Excelobj(i) = CreateObject("Excel.Application")
                oWBcon(i) = Excelobj(i).Workbooks.Open(file.FullName)
                Excelobj(i).Visible = False
            End If
            If defExportType = "E" And stype <> "EF" Then
                Excelobj(i).Sheets(shname).Activate()
                Excelobj(i).Visible = False

            End If


        Next
    End Sub

End Class
