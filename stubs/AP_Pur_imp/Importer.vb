' Stand-in for the POS product's workbook importer AP_Pur_imp.exe, written for VATGenerator's calls only.
' AP_Pur_imp.exe <product> <database> "<file>" <sheet> <table>: copies sheet <sheet> of the workbook (first row:
' column names) into a new table <table> of <database>. Server and password come from AP_Pur_imp.ini beside the
' exe (lines Server=... and Password=...), which the start script writes.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop.Excel

Module Importer

    Function Main(ByVal args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: AP_Pur_imp.exe <product> <database> ""<file>"" <sheet> <table>")
            Return 2
        End If
        ' The program starts "<folder>\AP_Pur_imp.exe"; Mono then takes the folder above as the application
        ' base, so the exe's own folder comes from its location, and the DLLs beside it are loaded from there.
        Dim here = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim dll = Path.Combine(here, New AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(dll), Assembly.LoadFrom(dll), Nothing)
            End Function
        Return Import(here, args)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function Import(ByVal here As String, ByVal args As String()) As Integer
        Try
            Dim settings = ReadSettings(Path.Combine(here, "AP_Pur_imp.ini"))
            Dim ws = Workbook.Load(args(2)).Sheet(args(3))

            ' Columns run from A up to the first empty header cell.
            Dim names As New List(Of String)
            Do While ws.GetValue(0, names.Count) IsNot Nothing
                names.Add(CStr(ws.GetValue(0, names.Count)))
            Loop

            ' Rows with no value in those columns are left out.
            Dim rows As New List(Of Object())
            For r = 1 To ws.Sheet.LastRowNum
                Dim vals(names.Count - 1) As Object
                Dim any = False
                For c = 0 To names.Count - 1
                    vals(c) = ws.GetValue(r, c)
                    any = any OrElse vals(c) IsNot Nothing
                Next
                If any Then rows.Add(vals)
            Next

            ' A column whose values are all numbers is float, any other varchar.
            Dim isFloat(names.Count - 1) As Boolean
            For c = 0 To names.Count - 1
                isFloat(c) = rows.Any(Function(v) v(c) IsNot Nothing) AndAlso
                             rows.All(Function(v) v(c) Is Nothing OrElse TypeOf v(c) Is Double)
            Next

            Dim table = Bracket(args(4))
            Dim cols = String.Join(", ", names.Select(Function(n, c) Bracket(n) & If(isFloat(c), " float", " varchar(max)")))
            Dim connStr = "Data Source=" & settings("server") & ";Initial Catalog=" & args(1) & ";User ID=sa;Password=" & settings("password")
            Using conn As New SqlConnection(connStr)
                conn.Open()
                Using create As New SqlCommand("CREATE TABLE " & table & " (" & cols & ")", conn)
                    create.ExecuteNonQuery()
                End Using
                Dim insert As New SqlCommand("INSERT INTO " & table & " (" & String.Join(", ", names.Select(AddressOf Bracket)) &
                                             ") VALUES (" & String.Join(", ", names.Select(Function(n, c) "@p" & c)) & ")", conn)
                For c = 0 To names.Count - 1
                    insert.Parameters.Add("@p" & c, If(isFloat(c), SqlDbType.Float, SqlDbType.NVarChar), If(isFloat(c), 8, 4000))
                Next
                For Each vals In rows
                    For c = 0 To names.Count - 1
                        insert.Parameters(c).Value = If(vals(c) Is Nothing, DBNull.Value, If(isFloat(c), vals(c), CStr(vals(c))))
                    Next
                    insert.ExecuteNonQuery()
                Next
            End Using
            Console.WriteLine(rows.Count & " rows imported into " & args(4))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("AP_Pur_imp: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Bracket(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>Key=Value lines; keys in lower case.</summary>
    Private Function ReadSettings(ByVal file As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each line In System.IO.File.ReadAllLines(file)
            Dim i = line.IndexOf("="c)
            If i > 0 Then d(line.Substring(0, i).Trim().ToLowerInvariant()) = line.Substring(i + 1).Trim()
        Next
        Return d
    End Function

End Module
