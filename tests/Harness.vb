Imports System.Reflection
Imports System.Threading
Imports VATGenerator

''' <summary>
''' Starts the program's globals as the POS product's command line does, opens the main window,
''' and answers the message boxes and dialogs that the program shows while a test's action runs.
''' </summary>
Public Module Harness
    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("VATGEN_TDS_PORT"), "14330")

    ''' <summary>The start-up handler's work for: product server database secret company [flags].</summary>
    Public Sub StartAs(ByVal product As String, ByVal database As String, ByVal company As String, ParamArray flags() As String)
        Dim args = {product, Server, database, "secret", company}.Concat(flags).ToArray
        Assert.True(Global.VATGenerator.My.MyApplication.ReadCommandLine(args))
        setProperties()
        InitApplicationPrep(PRODUCT_NAME)
    End Sub

    ''' <summary>Runs SQL on the started database through the program's own connection class.</summary>
    Public Function Sql(ByVal text As String) As DataTable
        Return New classConnection(dbname).GetDataTable(text, Nothing)
    End Function

    ''' <summary>Shows the default frmMain instance (frmMain_Load runs), answering what it shows.</summary>
    Public Function OpenMain(Optional ByVal onDialog As Action(Of Form) = Nothing) As frmMain
        Dim f = Global.VATGenerator.My.MyProject.Forms.frmMain
        Answer(Sub() f.Show(), onDialog:=onDialog)
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Disposes the main window without closing it (its FormClosing ends the process).</summary>
    Public Sub DisposeMain()
        Global.VATGenerator.My.MyProject.Forms.frmMain = Nothing
    End Sub

    ''' <summary>
    ''' Runs the action; every message box shown meanwhile is answered with the result and its
    ''' text collected; any other modal dialog is handed to onDialog on the UI thread.
    ''' </summary>
    Public Function Answer(ByVal action As Action, Optional ByVal result As DialogResult = DialogResult.Yes, Optional ByVal onDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim done As Boolean
        Dim watcher As New Thread(
            Sub()
                Do Until done
                    Thread.Sleep(200)
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                        If Not f.Modal Or handled.Contains(f) Then Continue For
                        handled.Add(f)
                        Dim box = f
                        If f.GetType.Name = "MessageBoxForm" Then
                            SyncLock texts
                                texts.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                            End SyncLock
                            f.BeginInvoke(Sub() box.DialogResult = result)
                        ElseIf onDialog IsNot Nothing Then
                            f.BeginInvoke(Sub() onDialog(box))
                        End If
                    Next
                Loop
            End Sub) With {.IsBackground = True}
        watcher.Start()
        Try
            action()
        Finally
            done = True
            watcher.Join()
        End Try
        Return texts
    End Function

    ''' <summary>Sets the state as the Setup dialog stores it.</summary>
    Public Sub UseState(ByVal state As String)
        Sql("delete from vat_forms")
        Sql("insert into vat_forms (VF_FORM_NAME, VF_COUNTRY) values ('" & state & "', 'INDIA')")
    End Sub

    ''' <summary>The cells' values of a sheet of a written workbook, as text.</summary>
    Public Function Cells(ByVal file As String, ByVal sheet As String, ParamArray addresses() As String) As String()
        Dim x As New Microsoft.Office.Interop.Excel.Application
        x.Workbooks.Open(file)
        x.Sheets(sheet).Activate()
        Dim values = addresses.Select(Function(a) CStr(x.Range(a).Value & "")).ToArray
        x.Quit()
        Return values
    End Function

    ''' <summary>Writes one cell of a sheet of a workbook and saves it.</summary>
    Public Sub SetCell(ByVal file As String, ByVal sheet As String, ByVal address As String, ByVal value As Object)
        Dim x As New Microsoft.Office.Interop.Excel.Application
        x.Workbooks.Open(file)
        x.Sheets(sheet).Activate()
        x.Range(address).Value = value
        x.ActiveWorkbook.Save()
        x.Quit()
    End Sub

    ''' <summary>FORM_I's RETURN sheet in the folder: TIN, shop name, the figures per rate, the purchase return and the formula.</summary>
    Public Function FormI(ByVal folder As String) As String()
        Return Cells(Path.Combine(folder, "FORM_I.xls"), "RETURN", "C3", "C4", "B9", "C9", "D9", "E9", "B10", "C10", "D10", "E10", "B11", "D11", "C13", "E14")
    End Function

    ''' <summary>Ticks the grid rows whose form names are given.</summary>
    Public Sub Tick(ByVal f As frmMain, ParamArray forms() As String)
        For Each row In f.DtGrid.Rows
            row.Cells("Select").Value = forms.Contains(CStr(row.Cells("FormName").Value))
        Next
    End Sub

    ''' <summary>Picks Custom Date in the month combo and sets the period.</summary>
    Public Sub SetPeriod(ByVal f As frmMain, ByVal from As Date, ByVal [to] As Date)
        f.cmbMonth.SelectedIndex = 0
        f.dtpFrom.Value = from
        f.dtpTo.Value = [to]
    End Sub
End Module

''' <summary>A test class that opens the main window: it is disposed (not closed) after each test.</summary>
Public MustInherit Class MainWindowTests
    Implements IDisposable

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        DisposeMain()
    End Sub
End Class
