' Declares the state and controls of the main Windows Forms window, as a partial class whose other
' part supplies InitializeComponent. The constructor builds the control tree first, and Dispose
' frees the designer's component container before the base form tears down the window.
' Per-instance fields hold working state shared by the form's members: Excel interop references,
' an XML document with a node list and current node, a DataTable with a current row, a dictionary
' and a stream writer.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Pens
Imports System.Data.SqlClient
Imports Excel = Microsoft.Office.Interop.Excel
Imports system.ComponentModel
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declaration"


    ''' <summary>
    ''' These arrays are declared without bounds, so each stays Nothing until it is sized with ReDim
    ''' or assigned.
    ''' </summary>
    Dim oWBcon() As Microsoft.Office.Interop.Excel.Workbook
    Dim EXSheetcon() As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim Excelobj() As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Inside the class this field hides the Excel import alias, which is why the interop types
    ''' above are written with full namespaces.
    ''' </summary>
    Dim Excel As Object
    ''--------Collections added for adding data-------''
    Dim obj As New Functions
    Public flgselect As Boolean
    Dim dictionary As New Dictionary(Of String, Integer)
    Dim oDoc As Object
    ''' <summary>
    ''' The XML document starts empty, while the node list and node below stay Nothing until a query
    ''' result is assigned.
    ''' </summary>
    Dim cmn_xd As New XmlDocument
    Dim cmn_nodlst As System.Xml.XmlNodeList
    Dim cmn_nod As XmlNode
    ''' <summary>
    ''' No New here, so the hashtable is Nothing until it is created.
    ''' </summary>
    Dim m_Primatives As Hashtable
    ''' <summary>
    ''' The table starts with no columns, and Dtrw stays Nothing until a row is assigned.
    ''' </summary>
    Dim DtForm As New DataTable
    ''' <summary>
    ''' The writer is Nothing until a file is opened, so any write before that throws.
    ''' </summary>
    Dim objWriter As System.IO.StreamWriter
    Dim Dtrw As DataRow
    Dim exitFlag As Boolean = False
#End Region

    ''' <summary>
    ''' InitializeComponent must run first so the WithEvents fields are assigned and their Handles
    ''' clauses are wired before the form is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even when disposing the components throws.
        Try
            ' When disposing is False the call comes from the finalizer, so managed components are
            ' left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' With WithEvents, assigning a control to one of these fields attaches any Handles-clause
    ''' handlers for it.
    ''' </summary>
    Friend WithEvents PANEL As System.Windows.Forms.Panel
    Friend WithEvents cmdVatSettings As Infragistics.Win.Misc.UltraButton
    Friend WithEvents PgAnneX As System.Windows.Forms.ProgressBar
    Friend WithEvents DtGrid As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdClose As Infragistics.Win.Misc.UltraButton
    ''' <summary>
    ''' The from and to pickers bound a date range, and dtphqfrom and dtphqto form a second range on
    ''' another panel.
    ''' </summary>
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmdExport As Infragistics.Win.Misc.UltraButton
    Friend WithEvents pbMain As System.Windows.Forms.ProgressBar
    Friend WithEvents UGExcelExporter As Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter
    Friend WithEvents picVat As System.Windows.Forms.PictureBox
    Friend WithEvents picWebSite As System.Windows.Forms.PictureBox
    Friend WithEvents cmbMonth As System.Windows.Forms.ComboBox
    Friend WithEvents grd As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents CmdConsolidate As Infragistics.Win.Misc.UltraButton
    Friend WithEvents cmdVatsummary As Infragistics.Win.Misc.UltraButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Lblstate As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblcountry As System.Windows.Forms.Label
    Friend WithEvents Lable5 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents pnlhqlogin As System.Windows.Forms.Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmdhqlogin As System.Windows.Forms.Button
    Friend WithEvents txthqpassword As System.Windows.Forms.TextBox
    Friend WithEvents txthqusername As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents pnldownload As System.Windows.Forms.Panel
    Friend WithEvents cmdproceed As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cmbhqmonth As System.Windows.Forms.ComboBox
    Friend WithEvents dtphqto As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtphqfrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmbgroup As System.Windows.Forms.ComboBox
    Friend WithEvents cmbvatarea As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblprogress As System.Windows.Forms.Label
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler may touch these controls
    ''' directly.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
