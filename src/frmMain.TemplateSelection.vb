' Reads a template-definition INI file line by line, where a line like [[id~~kind~~vat]] opens a
' section and [[\id]] closes it. The lines between the two are appended to a per-sheet INI in the
' Forms folder of the current state. At the closer, that file is passed to a report routine picked
' by the kind field (F, A or EF) and by Isconsolidated, and is then deleted. An export-type
' mismatch aborts the run: the output workbook is deleted and ResetOperation is set. At end of
' file the open Excel workbook or office document is saved and closed; on error it is closed
' unsaved.
Option Compare Binary
Option Explicit On

Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' xlsPth is the output workbook and is deleted on any abort. onlyPath is used instead of
    ''' xlsPth only for EF sections.
    ''' </summary>
    Public Sub Templateselection(ByVal xlsPth As String, ByVal iniPath As String, ByVal ExpType As String, ByVal onlyPath As String, Optional ByVal Isconsolidated As Boolean = False, Optional ByVal strFormName As String = "")
        Dim SheetId As String = ""
        Dim iniReader As IO.StreamReader = Nothing
        Try

            Dim flag As Boolean
            Dim usingtemplt As String
            ' Left untyped (Object) so it can hold the Nothing that ReadLine returns at end of
            ' stream, which ends the loop.
            Dim line

            Dim splittxt
            Dim ExpectVat As String

            iniReader = New IO.StreamReader(iniPath)
            Do
                line = iniReader.ReadLine()
                ' Example: "[[VAT100~~F~~E]]" has its brackets removed, giving "VAT100~~F~~E",
                ' which splits into {"VAT100","F","E"}. So SheetId is VAT100, the kind is F, and
                ' ExpectVat is E. Closing lines start with "[[\" and are excluded here.
                If ((InStr(line, "[[") <> 0) And InStr(line, "[[\") = 0) Then
                    splittxt = Split(Replace(Replace((line), "]]", ""), "[[", ""), "~~")
                    SheetId = splittxt(0) 'sheet ID
                    usingtemplt = splittxt(1) 'either 'A' or 'F'
                    ' ExpectVat is declared outside the loop and never cleared. A header without a
                    ' third field therefore keeps the value from an earlier header.
                    If UBound(splittxt) = 2 Then
                        ExpectVat = UCase(splittxt(2))
                    End If
                End If
                ' An unset ExpectVat is Nothing, and VB string comparison treats that as equal to
                ' "". The check is skipped until some header supplies a third field. It then runs
                ' again on every following line, not only on headers.
                If ExpectVat <> "" Then
                    If (ExpectVat = "E" And defExportType = "O") Then
                        MsgBox("Access Denied!. This template contains Excel macros. It wont export on Open office. Please install Excel and try again.", MsgBoxStyle.Critical)
                        If System.IO.File.Exists(xlsPth) = True Then
                            System.IO.File.Delete(xlsPth)
                        End If
                        iniReader.Close()
                        ResetOperation = True
                        Exit Sub
                    ElseIf (ExpectVat = "O" And defExportType = "E") Then
                        MsgBox("Access Denied!. This template contains Excel macros. It wont export on MS Excel. Please install Open office and try again.", MsgBoxStyle.Critical)
                        If System.IO.File.Exists(xlsPth) = True Then
                            System.IO.File.Delete(xlsPth)
                        End If
                        iniReader.Close()
                        ResetOperation = True
                        Exit Sub
                    End If
                End If
                ' This rule does not depend on ExpectVat: for this state, any section of kind A
                ' blocks the office export path.
                If StrState = "KERALA" And usingtemplt = "A" And defExportType = "O" Then
                    MsgBox("Access Denied!. This template contains Excel macros. It wont export in Open office. Please install Excel and try again.", MsgBoxStyle.Critical)
                    If System.IO.File.Exists(xlsPth) = True Then
                        System.IO.File.Delete(xlsPth)
                    End If
                    iniReader.Close()
                    ResetOperation = True
                    Exit Sub
                End If

                If flag = False Then ''''' Set in while loop '''''''

                    If InStr(line, "[[" & SheetId) <> 0 Then ''''' Main Sheet ID '''''''
                        flag = True
                    End If

                ElseIf flag = True Then

                    If InStr(line, "[[\" & SheetId) <> 0 Then ''''' Main Sheet ID '''''''
                        flag = False
                        ' Each branch reads the per-sheet INI just built. Consolidated runs also
                        ' need an existing C_VAT_FORM folder; without it nothing is generated, but
                        ' the file is still deleted.
                        If usingtemplt = "F" Then
                            If Isconsolidated = False Then
                                CommonVatReport(xlsPth, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", ExpType, SheetId, iniPath)
                            Else
                                If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName) Then
                                    ConsolidatedVAT(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName & "\", xlsPth, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", ExpType, SheetId, usingtemplt)
                                End If

                            End If


                            ' The writer below appends, so the file is removed once used. A later
                            ' section with the same id then starts from an empty file.
                            If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                                System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
                            End If
                        ElseIf usingtemplt = "A" Then
                            If Isconsolidated = False Then
                                If is_hq = True Then
                                    CommonVatAnnexureBulkHQ(xlsPth, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", ExpType, SheetId, iniPath)
                                Else
                                    CommonVatAnnexureNONHQ(xlsPth, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", ExpType, SheetId, iniPath)
                                End If


                                If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                                    System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
                                End If
                            Else
                                If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName) Then
                                    ConsolidatedVatAnnexure(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName & "\", xlsPth, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", ExpType, SheetId, usingtemplt)
                                End If

                                If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                                    System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
                                End If
                            End If


                        ElseIf usingtemplt = "EF" Then
                            If Isconsolidated = False Then
                                VatAnnexure(onlyPath, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", SheetId, iniPath)


                                If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                                    System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
                                End If
                            Else
                                ' Consolidated e-filing looks up its folder by sheet ID, not
                                ' strFormName, and writes to onlyPath\<id>.xls instead of xlsPth.
                                If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & SheetId) Then
                                    consolidatedEFilling(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & SheetId & "\", onlyPath & "\" & SheetId, apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", SheetId, ExpType)
                                End If

                                If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                                    System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
                                End If
                            End If
                        End If
                    End If
                End If
                ' Only body lines are copied; the header and closer lines both contain the id and
                ' are left out. InStr returns 0 for a Nothing line, so the last pass at end of
                ' stream gets through the tests above.
                If flag = True And InStr(line, "[[" & SheetId) = 0 And InStr(line, "[[\" & SheetId) = 0 Then
                    ' The same ".INI" name as the readers and the deletes use.
                    Dim text As New System.IO.StreamWriter(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI", True)
                    text.WriteLine(line)
                    text.Close() ''' Write to File'
                End If
            Loop Until line Is Nothing
            ' Excel and oDoc are not created in this method. Whichever matches defExportType is
            ' saved and released once, after every section has been handled.
            iniReader.Close()

            If defExportType = "E" And Excel Is Nothing = False Then
                Excel.ActiveWorkbook.Save()
                Excel.Quit()
                Excel = Nothing

            ElseIf defExportType = "O" And Not oDoc Is Nothing Then

                oDoc.store()
                oDoc.Close(True)
                oDoc = Nothing
            End If
            ''''''''''''''''''''''''Operation End''''''''''''''''''''''''''''''''''''

        Catch ex As Exception
            ' On error, the application closes without saving, and the next export starts a new one.
            If defExportType = "E" Then
                If Excel Is Nothing = False Then Excel.Quit()
                Excel = Nothing
            Else
                If Not oDoc Is Nothing Then oDoc.Close(True)
                oDoc = Nothing
            End If
            ' The reader is still open if the failure happened inside the loop.
            If iniReader IsNot Nothing Then iniReader.Close()
            ' Removes any half-written per-sheet INI, so a later run does not append to leftover
            ' lines.
            If System.IO.File.Exists(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI") = True Then
                System.IO.File.Delete(apppath & "\Forms\" & StrState & "\" & SheetId & ".INI")
            End If
            ' The log records the INI path and the last SheetId read, which locates the section
            ' being processed when the error occurred.
            WriteErrorLog(ex.Message & vbNewLine & iniPath & " " & "\" & " " & SheetId, True, "frmMain", "Templateselection", False, "")
        End Try
    End Sub
End Class
