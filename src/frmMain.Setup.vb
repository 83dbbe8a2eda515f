' Helpers for the main form: turning a file path into a file URL, recreating the VAT_VALUES work
' table, and filling two month combos plus a name-to-number map in which "Custom Date" is 0. The
' URL and combo routines log any exception instead of raising it. Closing the form ends the whole
' application.
Option Explicit On


Imports Infragistics.Win.UltraWinGrid.ExcelExport
Imports System.IO
Imports System.Threading
Imports Infragistics.Excel
Imports System.Collections.Generic
Imports Infragistics.Win
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Function ConvertToUrl(ByVal strFile) As String
        Try
            strFile = Replace(strFile, "\", "/")
            strFile = Replace(strFile, ":", "|")
            strFile = Replace(strFile, " ", "%20")
            strFile = "file:///" + strFile
            ConvertToUrl = strFile
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "frmMain", "ConvertToUrl", False, "")
        End Try

    End Function

    ''' <summary>
    ''' Drops VAT_VALUES only if sysobjects in the dbname database lists it as a user table, then
    ''' creates it again. The create step would fail if the drop had not run first. Doubling "]"
    ''' keeps the bracketed database name valid, and the identity column starts again at 1.
    ''' </summary>
    Public Sub defMain()
        'make and empty the table


        CoMMonVariable.SQLCONN.ExecuteQry("IF EXISTS(SELECT name FROM [" & Replace(CoMMonVariable.dbname, "]", "]]") & "]..sysobjects WHERE name = 'VAT_VALUES' AND xtype='U') " & vbTab & "DROP table VAT_VALUES", True, Nothing, 30000)
        CoMMonVariable.SQLCONN.ExecuteQry(" create table VAT_VALUES (vv_autoid int IDENTITY(1,1) NOT NULL,VV_TAX_PERC FLOAT,VV_TRANSAMT FLOAT,VV_TAXAMT FLOAT,VV_TAG VARCHAR(10),VV_DISCAMT FLOAT,VV_INCTAXAMT FLOAT,VV_CSTAMT FLOAT,VV_CSTTAXAMT FLOAT,VV_WOAMT FLOAT,VV_WOTAXAMT FLOAT,VV_Suramt FLOAT,vv_mrpval FLOAT,vv_mrptax FLOAT)", True, Nothing, 30000)

    End Sub

    Public Function LoadMonthCombo()
        Try
            ' Clearing first lets repeated calls rebuild the map from empty.
            Call dictionary.Clear()
            Call dictionary.Add("Custom Date", 0)
            Call dictionary.Add("JANUARY", 1)
            Call dictionary.Add("FEBRUARY", 2)
            Call dictionary.Add("MARCH", 3)
            Call dictionary.Add("APRIL", 4)
            Call dictionary.Add("MAY", 5)
            Call dictionary.Add("JUNE", 6)
            Call dictionary.Add("JULY", 7)
            Call dictionary.Add("AUGUST", 8)
            Call dictionary.Add("SEPTEMBER", 9)
            Call dictionary.Add("OCTOBER", 10)
            Call dictionary.Add("NOVEMBER", 11)
            Call dictionary.Add("DECEMBER", 12)

            ' The items follow the map's values in order, so a combo's SelectedIndex equals the
            ' month number, with index 0 for Custom Date.
            cmbMonth.Items.Clear()
            cmbMonth.Items.Add("Custom Date")
            cmbMonth.Items.Add("JANUARY")
            cmbMonth.Items.Add("FEBRUARY")
            cmbMonth.Items.Add("MARCH")
            cmbMonth.Items.Add("APRIL")
            cmbMonth.Items.Add("MAY")
            cmbMonth.Items.Add("JUNE")
            cmbMonth.Items.Add("JULY")
            cmbMonth.Items.Add("AUGUST")
            cmbMonth.Items.Add("SEPTEMBER")
            cmbMonth.Items.Add("OCTOBER")
            cmbMonth.Items.Add("NOVEMBER")
            cmbMonth.Items.Add("DECEMBER")
            cmbMonth.SelectedIndex = 0

            cmbhqmonth.Items.Clear()
            cmbhqmonth.Items.Add("Custom Date")
            cmbhqmonth.Items.Add("JANUARY")
            cmbhqmonth.Items.Add("FEBRUARY")
            cmbhqmonth.Items.Add("MARCH")
            cmbhqmonth.Items.Add("APRIL")
            cmbhqmonth.Items.Add("MAY")
            cmbhqmonth.Items.Add("JUNE")
            cmbhqmonth.Items.Add("JULY")
            cmbhqmonth.Items.Add("AUGUST")
            cmbhqmonth.Items.Add("SEPTEMBER")
            cmbhqmonth.Items.Add("OCTOBER")
            cmbhqmonth.Items.Add("NOVEMBER")
            cmbhqmonth.Items.Add("DECEMBER")
            cmbhqmonth.SelectedIndex = 0
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "frmMain", "LoadMonthCombo", False, "")
        End Try
    End Function

    ''' <summary>
    ''' End stops the whole process at once rather than only closing this form.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        End
    End Sub

End Class
