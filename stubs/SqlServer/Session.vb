' Stand-in for SQL Server: one client connection (PRELOGIN, LOGIN7, SQL batches, RPC, attention) on one PostgreSQL connection, written for VATGenerator's calls only.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Public Class Session
    Public Shared Password As String
    Public Shared ConnectionString As String
    ' Spellings of names from DDL (lower case -> as written), shared by all connections and kept in public.tds_names.
    Private Shared spellings As ConcurrentDictionary(Of String, String)

    Private ReadOnly client As TcpClient
    Private ReadOnly tds As TdsStream
    Private pg As NpgsqlConnection
    Private loginDb As String = "master"
    Private currentDb As String = "master"
    ' Parameters of the sp_executesql statement being run ($1, $2, ... in its statements).
    Private bind As List(Of NpgsqlParameter)

    Public Sub New(c As TcpClient)
        client = c
        tds = New TdsStream(c.GetStream())
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = tds.ReadMessage(type, status)
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(msg) Then Exit Do
                    Case &H1 : Batch(msg, status)
                    Case &H3 : Rpc(msg, status)
                    ' An attention gets an immediate DONE with the attention flag; since each
                    ' request here runs to its end before the next message is read, nothing is
                    ' cancelled, whereas SQL Server stops the running request.
                    Case &H6
                        Dim w As New TokenWriter()
                        w.Done(&HFD, &H20, 0, 0)
                        tds.WriteMessage(4, w.ToArray())
                End Select
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    Private Sub PreLogin()
        Dim w As New TokenWriter()
        Dim opts = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}
        Dim offset = opts.Length * 5 + 1
        For Each o In opts
            w.B(o.Item1) : w.B(offset >> 8) : w.B(offset And &HFF) : w.B(0) : w.B(o.Item2)
            offset += o.Item2
        Next
        w.B(&HFF)
        w.Bytes({15, 0, 7, &HD0, 0, 0})   ' version
        w.B(2)                             ' encryption not supported
        w.B(0)                             ' instance
        w.B(0)                             ' MARS off
        tds.WriteMessage(4, w.ToArray())
    End Sub

    Private Shared Function LoginField(msg As Byte(), at As Integer) As String
        Dim offset = BitConverter.ToUInt16(msg, at)
        Dim length = BitConverter.ToUInt16(msg, at + 2)
        Return Encoding.Unicode.GetString(msg, offset, length * 2)
    End Function

    Private Function Login(msg As Byte()) As Boolean
        Dim user = LoginField(msg, 40)
        Dim pwBytes = New Byte(BitConverter.ToUInt16(msg, 46) * 2 - 1) {}
        Dim pwOffset = BitConverter.ToUInt16(msg, 44)
        For i = 0 To pwBytes.Length - 1
            Dim b = msg(pwOffset + i) Xor &HA5
            pwBytes(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim db = LoginField(msg, 68)
        If db = "" Then db = "master"
        Dim w As New TokenWriter()
        ' Only the login sa, compared without case, with the shared Password is accepted; SQL
        ' Server checks the login against its own logins.
        If user.ToLowerInvariant() <> "sa" OrElse Encoding.Unicode.GetString(pwBytes) <> Password Then
            w.Message(&HAA, 18456, 14, "Login failed for user '" & user & "'.")
            w.Done(&HFD, 2, 0, 0)
            tds.WriteMessage(4, w.ToArray())
            Return False
        End If
        pg = New NpgsqlConnection(ConnectionString)
        pg.Open()
        LoadSpellings()
        If Not SchemaExists(db) Then
            w.Message(&HAA, 4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            w.Done(&HFD, 2, 0, 0)
            tds.WriteMessage(4, w.ToArray())
            Return False
        End If
        loginDb = db
        UseDatabase(db)
        w.EnvChange(1, db, "master")
        w.EnvChangeBytes(7, TokenWriter.Collation)
        w.LoginAck()
        Dim size = CInt(BitConverter.ToUInt32(msg, 8))
        If size < 512 OrElse size > 32767 Then size = 4096
        w.EnvChange(4, size.ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
        tds.WriteMessage(4, w.ToArray())
        tds.PacketSize = size
        Return True
    End Function

    ''' <summary>
    ''' A database here is a PostgreSQL schema of the lower-cased name, and master always exists.
    ''' </summary>
    Private Function SchemaExists(db As String) As Boolean
        If db.ToLowerInvariant() = "master" Then Return True
        Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_namespace WHERE nspname = $1", pg)
            cmd.Parameters.AddWithValue(db.ToLowerInvariant())
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub UseDatabase(db As String)
        Dim schema = db.ToLowerInvariant()
        ' Every search path ends in public, so unqualified names can resolve to tables in public
        ' from any database, unlike separate SQL Server databases.
        Dim path = If(schema = "master", "public", """" & schema.Replace("""", """""") & """, public")
        Exec("SET search_path TO " & path)
        currentDb = db
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Skips ALL_HEADERS; returns the offset after them.
    Private Shared Function SkipHeaders(msg As Byte()) As Integer
        If msg.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    ' A reset-connection request goes back to the login database before the request runs.
    Private Sub ResetIfAsked(status As Byte, w As TokenWriter)
        ' A reset only switches back to the login database; SQL Server also clears the rest of the
        ' session state, such as temporary tables and SET options.
        If (status And &H18) = 0 Then Return
        If currentDb <> loginDb Then
            w.EnvChange(1, loginDb, currentDb)
            UseDatabase(loginDb)
        End If
        w.B(&HE3) : w.U16(3) : w.B(18) : w.B(0) : w.B(0)
    End Sub

    Private Sub Batch(msg As Byte(), status As Byte)
        Dim start = SkipHeaders(msg)
        Dim text = Encoding.Unicode.GetString(msg, start, msg.Length - start)
        Dim w As New TokenWriter()
        ResetIfAsked(status, w)
        Dim final = 0
        Dim sql As String = Nothing
        Try
            Dim tr As New Translator With {.ColumnType = AddressOf ColumnType}
            Dim names = QuerySpellings(text)
            For Each st In tr.Translate(text)
                sql = st.Sql
                Run(st, w, names)
            Next
        Catch ex As Exception
            Console.Error.WriteLine("batch: " & text & vbLf & "sql: " & sql)
            WriteError(w, ex)
            final = 2
        End Try
        w.Done(&HFD, final, 0, 0)
        tds.WriteMessage(4, w.ToArray())
    End Sub

    Private Shared Sub WriteError(w As TokenWriter, ex As Exception)
        Dim number = 50000
        Dim text = ex.Message
        Dim pe = TryCast(ex, PostgresException)
        If pe IsNot Nothing Then
            text = pe.MessageText
            ' Only three PostgreSQL error states get SQL Server numbers (invalid object 208,
            ' syntax 102, invalid column 207); every other failure is reported as 50000 with
            ' severity 16.
            If pe.SqlState = "42P01" Then number = 208
            If pe.SqlState = "42601" Then number = 102
            If pe.SqlState = "42703" Then number = 207
        End If
        Console.Error.WriteLine("error: " & text)
        w.Message(&HAA, number, 16, text)
    End Sub

    Private Sub Run(st As Stmt, w As TokenWriter, names As Dictionary(Of String, String))
        Select Case st.Kind
            Case "noop"
                w.Done(&HFD, 1, 0, 0)
            Case "if"
                Dim hit As Boolean
                Using cmd As New NpgsqlCommand(st.Sql, pg)
                    hit = CBool(cmd.ExecuteScalar())
                End Using
                If hit Xor st.Negate Then Run(st.Body, w, names) Else w.Done(&HFD, 1, 0, 0)
            Case "use"
                If Not SchemaExists(st.Name) Then Throw New Exception("Database '" & st.Name & "' does not exist.")
                w.EnvChange(1, st.Name, currentDb)
                UseDatabase(st.Name)
                w.Done(&HFD, 1, 0, 0)
            Case "createdb"
                Exec("CREATE SCHEMA """ & st.Name.Replace("""", """""") & """")
                w.Done(&HFD, 1, 0, 0)
            Case "bulk"
                w.Done(&HFD, &H11, &HC3, BulkInsert(st))
            Case Else
                Dim drop = Regex.Match(st.Sql, "^\s*DROP\s+(VIEW|TABLE)\s+(.+?)\s+CASCADE\s*$", RegexOptions.IgnoreCase)
                If drop.Success Then Scalar("SELECT public.tds_mark_dependants($1)", drop.Groups(2).Value)
                ' SELECT ... INTO from a UNION ALL of whole tables: tables without rows are left out, since an empty sheet's import
                ' (AP_Pur_imp) has text columns that PG cannot unite with float ones, where SQL Server converts them.
                Dim union = Regex.Match(st.Sql, "^\s*CREATE\s+TABLE\s+\S+\s+AS\s+SELECT\s+\*\s+FROM\s+\(((?:\s*(?:UNION\s+ALL\s+)?SELECT\s+\*\s+FROM\s+[^\s()]+)+)\s*\)", RegexOptions.IgnoreCase)
                If union.Success Then
                    Dim tables = Regex.Matches(union.Groups(1).Value, "FROM\s+(\S+)", RegexOptions.IgnoreCase).Select(Function(t) t.Groups(1).Value).ToList()
                    Dim kept = tables.Where(Function(t) CBool(Scalar("SELECT EXISTS (SELECT 1 FROM " & t & ")"))).DefaultIfEmpty(tables(0))
                    st.Sql = st.Sql.Substring(0, union.Groups(1).Index) & " " & String.Join(" UNION ALL ", kept.Select(Function(t) "SELECT * FROM " & t)) & st.Sql.Substring(union.Groups(1).Index + union.Groups(1).Length)
                End If
                Using cmd As New NpgsqlCommand(st.Sql, pg)
                    cmd.CommandTimeout = 0
                    If bind IsNot Nothing Then cmd.Parameters.AddRange(bind.Select(Function(b) b.Clone()).ToArray())
                    Using r = cmd.ExecuteReader()
                        If r.FieldCount > 0 AndAlso Not (r.FieldCount = 1 AndAlso r.GetDataTypeName(0) = "void") Then
                            Dim rs = ResultSet.Read(r)
                            For i = 0 To rs.Names.Count - 1
                                rs.Names(i) = Spelling(rs.Names(i), names)
                            Next
                            rs.Write(w)
                            w.Done(&HFD, &H11, &HC1, rs.Rows.Count)
                        ElseIf r.RecordsAffected >= 0 AndAlso Regex.IsMatch(st.Sql, "^\s*(INSERT|UPDATE|DELETE|CREATE\s+TABLE\s+\S+\s+AS)\b", RegexOptions.IgnoreCase) Then
                            While r.Read()
                            End While
                            w.Done(&HFD, &H11, &HC3, r.RecordsAffected)
                        Else
                            w.Done(&HFD, 1, 0, 0)
                        End If
                    End Using
                End Using
                Dim view = Regex.Match(st.Sql, "^\s*CREATE\s+VIEW\s+(\S+)\s", RegexOptions.IgnoreCase)
                If view.Success Then Scalar("SELECT public.tds_remember_view($1, $2)", view.Groups(1).Value, st.Sql)
                If Regex.IsMatch(st.Original, "^\s*(CREATE|ALTER|EXEC|SELECT\s.*\sINTO\s)", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
                    RecordSpellings(st.Original)
                    Scalar("SELECT public.tds_recreate_pending()")
                End If
        End Select
    End Sub

    Private Function Scalar(sql As String, ParamArray args As String()) As Object
        Using cmd As New NpgsqlCommand(sql, pg)
            For Each a In args
                cmd.Parameters.AddWithValue(a)
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function ColumnType(table As String, column As String) As String
        Dim parts = table.Split("."c)
        Using cmd As New NpgsqlCommand("SELECT data_type FROM information_schema.columns WHERE table_schema = " &
                                       If(parts.Length > 1, "$3", "current_schema()") & " AND table_name = $1 AND column_name = $2", pg)
            cmd.Parameters.AddWithValue(parts(parts.Length - 1).ToLowerInvariant())
            cmd.Parameters.AddWithValue(column.ToLowerInvariant())
            If parts.Length > 1 Then cmd.Parameters.AddWithValue(parts(0).ToLowerInvariant())
            Return TryCast(cmd.ExecuteScalar(), String)
        End Using
    End Function

    ' BULK INSERT: the stand-in reads the client's file and copies the rows in.
    Private Function BulkInsert(st As Stmt) As Long
        Dim rowTerm = If(st.RowTerm = vbLf, vbLf, st.RowTerm)
        Dim lines = File.ReadAllText(st.FilePath).Split(rowTerm)
        Dim count = 0L
        Using writer = pg.BeginTextImport("COPY " & st.Name & " FROM STDIN")
            For i = st.FirstRow - 1 To lines.Length - 1
                Dim line = lines(i).TrimEnd(ChrW(13))
                If line = "" Then Continue For
                Dim fields = line.Split(st.FieldTerm).Select(Function(f) If(f = "", "\N", f.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")))
                writer.Write(String.Join(vbTab, fields) & vbLf)
                count += 1
            Next
        End Using
        Return count
    End Function

    Private Sub Rpc(msg As Byte(), status As Byte)
        Dim w As New TokenWriter()
        ResetIfAsked(status, w)
        Dim p = SkipHeaders(msg)
        Dim nameLength = BitConverter.ToUInt16(msg, p) : p += 2
        Dim proc As String
        If nameLength = &HFFFF Then
            proc = "#" & BitConverter.ToUInt16(msg, p) : p += 2
        Else
            proc = Encoding.Unicode.GetString(msg, p, nameLength * 2) : p += nameLength * 2
        End If
        p += 2
        Dim params As New List(Of (Name As String, Output As Boolean, Value As Object, IsText As Boolean))
        While p < msg.Length AndAlso msg(p) <> &HFF AndAlso msg(p) <> &H80
            Dim n = msg(p)
            Dim pname = Encoding.Unicode.GetString(msg, p + 1, n * 2) : p += 1 + n * 2
            Dim output = (msg(p) And 1) <> 0 : p += 1
            Dim type = msg(p) : p += 1
            Dim value As Object = Nothing
            Dim isText = False
            ' Only int, bit, float, datetime and char, varchar, nchar or nvarchar parameters are
            ' read; any other type throws outside the request's error handling and so ends the
            ' connection, where SQL Server accepts it.
            Select Case type
                Case &H26, &H68, &H6D, &H6F
                    p += 1
                    Dim len = msg(p) : p += 1
                    If len > 0 Then
                        Select Case type
                            Case &H26
                                If len = 8 Then value = BitConverter.ToInt64(msg, p) Else If len = 4 Then value = BitConverter.ToInt32(msg, p) Else value = CInt(If(len = 2, BitConverter.ToInt16(msg, p), msg(p)))
                            Case &H68 : value = msg(p) <> 0
                            Case &H6D : value = If(len = 8, BitConverter.ToDouble(msg, p), CDbl(BitConverter.ToSingle(msg, p)))
                            Case &H6F : value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(msg, p)).AddMilliseconds(BitConverter.ToUInt32(msg, p + 4) / 0.3)
                        End Select
                    End If
                    p += len
                Case &HA7, &HAF, &HE7, &HEF
                    isText = True
                    p += 7
                    Dim len = BitConverter.ToUInt16(msg, p) : p += 2
                    If len <> &HFFFF Then
                        value = If(type >= &HE7, Encoding.Unicode.GetString(msg, p, len), Encoding.Latin1.GetString(msg, p, len))
                        p += len
                    End If
                Case Else
                    Throw New NotSupportedException("RPC parameter type " & type)
            End Select
            params.Add((pname, output, value, isText))
        End While
        ' Only sp_executesql, by name or by its id 10, runs as such; any other procedure becomes a
        ' call of the PostgreSQL function of that name, lower-cased and without dbo.
        If proc = "#10" OrElse proc.ToLowerInvariant() = "sp_executesql" Then
            ExecuteSql(params, w)
            Return
        End If
        Dim final = 0
        Try
            Dim fn = Regex.Replace(proc, "^(\[?dbo\]?\.)", "", RegexOptions.IgnoreCase).Replace("[", "").Replace("]", "").ToLowerInvariant()
            Dim inputs = params.Where(Function(x) Not x.Output).ToList()
            Dim sql = "SELECT " & fn & "(" & String.Join(", ", Enumerable.Range(1, inputs.Count).Select(Function(i) "$" & i)) & ")"
            Dim result As Object
            Using cmd As New NpgsqlCommand(sql, pg)
                cmd.CommandTimeout = 0
                For Each x In inputs
                    Dim prm As New NpgsqlParameter With {.Value = If(x.Value, DBNull.Value)}
                    If x.IsText Then prm.NpgsqlDbType = NpgsqlDbType.Text
                    cmd.Parameters.Add(prm)
                Next
                result = cmd.ExecuteScalar()
            End Using
            ' The return status is always 0, and every output parameter is sent the function's
            ' single scalar result, typed as nvarchar or int; SQL Server returns each output
            ' parameter's own value.
            w.B(&H79) : w.U32(0)
            For i = 0 To params.Count - 1
                If Not params(i).Output Then Continue For
                w.B(&HAC) : w.U16(i) : w.BVarchar(params(i).Name) : w.B(1) : w.U32(0) : w.U16(1)
                Dim kind = If(params(i).IsText OrElse TypeOf result Is String, "nvarchar", "int4")
                ResultSet.TypeInfo(w, kind)
                ResultSet.Value(w, kind, If(kind = "nvarchar" AndAlso result IsNot Nothing AndAlso Not TypeOf result Is DBNull, Convert.ToString(result), result))
            Next
        Catch ex As Exception
            WriteError(w, ex)
            final = 2
        End Try
        w.Done(&HFE, final, &HE0, 0)
        tds.WriteMessage(4, w.ToArray())
    End Sub

    ' sp_executesql (parameterised commands): statement, declarations, then the values by name. The statement runs as
    ' a batch whose @names become PG parameters.
    Private Sub ExecuteSql(params As List(Of (Name As String, Output As Boolean, Value As Object, IsText As Boolean)), w As TokenWriter)
        Dim order As New List(Of String)
        Dim text = Regex.Replace(CStr(params(0).Value), "'(?:[^']|'')*'|(@\w+)",
            Function(m)
                If Not m.Groups(1).Success Then Return m.Value
                Dim n = m.Value.ToLowerInvariant()
                If Not order.Contains(n) Then order.Add(n)
                Return "$" & (order.IndexOf(n) + 1)
            End Function)
        bind = order.Select(Function(n)
                                Dim x = params.Skip(2).First(Function(q) q.Name.ToLowerInvariant() = n)
                                Dim prm As New NpgsqlParameter With {.Value = If(x.Value, DBNull.Value)}
                                If x.IsText Then prm.NpgsqlDbType = NpgsqlDbType.Text
                                Return prm
                            End Function).ToList()
        Dim final = 0
        Try
            Dim tr As New Translator With {.ColumnType = AddressOf ColumnType}
            For Each st In tr.Translate(text)
                Run(st, w, QuerySpellings(text))
            Next
        Catch ex As Exception
            Console.Error.WriteLine("sp_executesql: " & text)
            WriteError(w, ex)
            final = 2
        Finally
            bind = Nothing
        End Try
        w.B(&H79) : w.U32(0)
        w.Done(&HFE, final, &HE0, 0)
        tds.WriteMessage(4, w.ToArray())
    End Sub

    ' Result column names: the spelling written in the query, else the one from the DDL, else PG's.
    Private Shared Function QuerySpellings(text As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(text, "\[([^\]]+)\]|""([^""]+)""|([A-Za-z_][\w$#]*)")
            Dim name = m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value
            If Not d.ContainsKey(name.ToLowerInvariant()) Then d(name.ToLowerInvariant()) = name
        Next
        Return d
    End Function

    Private Shared Function Spelling(pgName As String, names As Dictionary(Of String, String)) As String
        If pgName = "?column?" Then Return ""
        Dim s As String = Nothing
        If names.TryGetValue(pgName.ToLowerInvariant(), s) Then Return s
        If spellings.TryGetValue(pgName.ToLowerInvariant(), s) Then Return s
        Return pgName
    End Function

    Private Sub LoadSpellings()
        If spellings IsNot Nothing Then Return
        Dim d As New ConcurrentDictionary(Of String, String)
        Using cmd As New NpgsqlCommand("SELECT lname, name FROM public.tds_names", pg)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    d(r.GetString(0)) = r.GetString(1)
                End While
            End Using
        End Using
        spellings = d
    End Sub

    Private Sub RecordSpellings(text As String)
        For Each kv In QuerySpellings(text)
            If spellings.TryGetValue(kv.Key, Nothing) AndAlso spellings(kv.Key) = kv.Value Then Continue For
            spellings(kv.Key) = kv.Value
            Using cmd As New NpgsqlCommand("INSERT INTO public.tds_names VALUES ($1, $2) ON CONFLICT (lname) DO UPDATE SET name = excluded.name", pg)
                cmd.Parameters.AddWithValue(kv.Key)
                cmd.Parameters.AddWithValue(kv.Value)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub
End Class
