' Stand-in for SQL Server: rewrites the T-SQL that VATGenerator sends into PostgreSQL statements, written for VATGenerator's calls only.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Stmt
    Public Kind As String = "sql"     ' sql, if, noop, use, createdb, bulk
    Public Sql As String
    Public Original As String
    Public Negate As Boolean
    Public Body As Stmt
    Public Name As String
    Public FilePath As String
    Public FieldTerm As String = vbTab
    Public RowTerm As String = vbLf
    Public FirstRow As Integer = 1
End Class

Public Class Translator
    ' Masked text: string literals become \x01n\x02, [names] and "names" become \x03n\x04.
    Private Const ID As String = "(?:[A-Za-z_#][\w#$]*|\x03\d+\x04)"
    Private Const QID As String = ID & "(?:\s*\." & ID & ")*"
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly lits As New List(Of String)
    Private ReadOnly origs As New List(Of String)
    ' Returns the PG data type of a column (table, column), for '' into numeric columns.
    Public ColumnType As Func(Of String, String, String)

    Public Function Translate(text As String) As List(Of Stmt)
        Dim result As New List(Of Stmt)
        For Each piece In SplitTop(Mask(text), ";"c)
            If piece.Trim() <> "" Then result.Add(Statement(piece))
        Next
        Return result
    End Function

    Private Function Mask(s As String) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < s.Length
            Dim c = s(i)
            ' An N before a literal is dropped, so Unicode and plain literals are not told apart.
            If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c)) Then
                i += 1
                Continue While
            End If
            If c = "'"c Then
                Dim j = i + 1
                While j < s.Length
                    If s(j) = "'"c Then
                        If j + 1 < s.Length AndAlso s(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                sb.Append(Add(s.Substring(i, Math.Min(j, s.Length - 1) - i + 1), Nothing, 1))
                i = j + 1
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim j = s.IndexOf(close, i + 1)
                If j < 0 Then j = s.Length
                Dim name = s.Substring(i + 1, j - i - 1)
                If name.ToLowerInvariant() = "dbo" Then
                    sb.Append("dbo")
                Else
                    sb.Append(Add("""" & name.ToLowerInvariant().Replace("""", """""") & """", name, 3))
                End If
                i = j + 1
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                Dim j = s.IndexOf(vbLf, i)
                i = If(j < 0, s.Length, j)
            ElseIf c = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                Dim j = s.IndexOf("*/", i + 2)
                i = If(j < 0, s.Length, j + 2)
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function Add(text As String, orig As String, kind As Integer) As String
        lits.Add(text)
        origs.Add(If(orig, text))
        Return ChrW(kind) & (lits.Count - 1).ToString() & ChrW(kind + 1)
    End Function

    Private Function Unmask(s As String, Optional original As Boolean = False) As String
        Return Regex.Replace(s, "([\x01\x03])(\d+)[\x02\x04]",
            Function(m)
                Dim n = CInt(m.Groups(2).Value)
                If original AndAlso m.Groups(1).Value = ChrW(3) Then Return "[" & origs(n) & "]"
                Return lits(n)
            End Function)
    End Function

    ' The value of a masked string literal, or the name of a masked identifier.
    Private Function LitValue(token As String) As String
        Dim m = Regex.Match(token, "^\s*[\x01\x03](\d+)[\x02\x04]\s*$")
        If Not m.Success Then Return token.Trim().ToLowerInvariant()
        Dim t = lits(CInt(m.Groups(1).Value))
        Return t.Substring(1, t.Length - 2).Replace(t(0) & t(0), t(0))
    End Function

    Private Shared Function SplitTop(s As String, sep As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If s(i) = sep AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start)) : start = i + 1
        Next
        parts.Add(s.Substring(start))
        Return parts
    End Function

    Private Shared Function MatchParen(s As String, open As Integer) As Integer
        Dim depth = 0
        For i = open To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return s.Length - 1
    End Function

    Private Function Statement(masked As String) As Stmt
        Dim st As New Stmt With {.Original = Unmask(masked, True).Trim()}
        Dim s = Names(masked).Trim()
        Dim m = Regex.Match(s, "^IF\s+(NOT\s+)?EXISTS\s*\(", Opts)
        If m.Success Then
            Dim close = MatchParen(s, m.Length - 1)
            st.Kind = "if"
            st.Negate = m.Groups(1).Success
            st.Sql = Finish("SELECT EXISTS(" & s.Substring(m.Length, close - m.Length) & ")")
            st.Body = Statement(s.Substring(close + 1))
            Return st
        End If
        ' These SET options are accepted and ignored, whereas SQL Server applies them to the
        ' session.
        If Regex.IsMatch(s, "^SET\s+\w+(\s*,\s*\w+)*\s+(ON|OFF)$|^SET\s+(DATEFORMAT|LANGUAGE|DATEFIRST|LOCK_TIMEOUT)\s", Opts) Then st.Kind = "noop" : Return st
        m = Regex.Match(s, "^USE\s+(" & ID & ")$", Opts)
        If m.Success Then st.Kind = "use" : st.Name = LitValue(m.Groups(1).Value) : Return st
        m = Regex.Match(s, "^CREATE\s+DATABASE\s+(" & ID & ")", Opts)
        ' CREATE DATABASE only creates a schema of the lower-cased name; anything after the name
        ' is ignored.
        If m.Success Then st.Kind = "createdb" : st.Name = LitValue(m.Groups(1).Value).ToLowerInvariant() : Return st
        ' Of the BULK INSERT options only FIRSTROW, FIELDTERMINATOR and ROWTERMINATOR are read;
        ' SQL Server honours the others, such as KEEPNULLS or CODEPAGE.
        m = Regex.Match(s, "^BULK\s+INSERT\s+(" & QID & ")\s+FROM\s+(\x01\d+\x02)\s*(?:WITH\s*\((.*)\))?\s*$", Opts)
        If m.Success Then
            st.Kind = "bulk"
            st.Name = Unmask(m.Groups(1).Value)
            st.FilePath = LitValue(m.Groups(2).Value).Replace("\", "/")
            Dim w = m.Groups(3).Value
            Dim o = Regex.Match(w, "FIRSTROW\s*=\s*(\d+)", Opts)
            If o.Success Then st.FirstRow = CInt(o.Groups(1).Value)
            o = Regex.Match(w, "FIELDTERMINATOR\s*=\s*(\x01\d+\x02)", Opts)
            If o.Success Then st.FieldTerm = Escapes(LitValue(o.Groups(1).Value))
            o = Regex.Match(w, "ROWTERMINATOR\s*=\s*(\x01\d+\x02)", Opts)
            If o.Success Then st.RowTerm = Escapes(LitValue(o.Groups(1).Value))
            Return st
        End If
        m = Regex.Match(s, "^CREATE\s+FUNCTION\s+(" & ID & ")", Opts)
        ' Only a function named formatdatetime is handled, and its body is replaced with a fixed
        ' call to public.tsql_formatdatetime; the client's own definition is not used.
        If m.Success AndAlso LitValue(m.Groups(1).Value) = "formatdatetime" Then
            st.Sql = "CREATE OR REPLACE FUNCTION formatdatetime(dt timestamp, fmt text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT public.tsql_formatdatetime(dt, fmt) $$"
            Return st
        End If
        m = Regex.Match(s, "^EXEC(?:UTE)?\s+(" & QID & ")\s*(.*)$", Opts)
        If m.Success Then
            st.Sql = Finish("SELECT " & m.Groups(1).Value & "(" & m.Groups(2).Value & ")")
            Return st
        End If
        m = Regex.Match(s, "^CREATE\s+TABLE\s+(" & QID & ")\s*\(", Opts)
        If m.Success Then
            Dim close = MatchParen(s, m.Length - 1)
            Dim defs = SplitTop(s.Substring(m.Length, close - m.Length), ","c).Select(AddressOf ColumnDef)
            s = "CREATE TABLE " & m.Groups(1).Value & " (" & String.Join(", ", defs) & ")"
        End If
        m = Regex.Match(s, "^ALTER\s+TABLE\s+(" & QID & ")\s+ADD\s+(?!COLUMN\b|CONSTRAINT\b)(.*)$", Opts)
        If m.Success Then
            s = "ALTER TABLE " & m.Groups(1).Value & " " & String.Join(", ", SplitTop(m.Groups(2).Value, ","c).Select(Function(d) "ADD COLUMN " & ColumnDef(d)))
        End If
        s = Regex.Replace(s, "^SELECT\s+(.*?)\s+INTO\s+(" & QID & ")\s+FROM\b", "CREATE TABLE $2 AS SELECT $1 FROM", Opts)
        ' A dropped table or view is dropped with CASCADE, so objects depending on it go too,
        ' whereas SQL Server drops only the named object.
        s = Regex.Replace(s, "^DROP\s+(VIEW|TABLE)\s+(" & QID & ")\s*$", "DROP $1 $2 CASCADE", Opts)
        m = Regex.Match(s, "^INSERT\s+INTO\s+(" & QID & ")\s*\(([^)]*)\)\s*VALUES\s*\((.*)\)\s*$", Opts)
        If m.Success AndAlso ColumnType IsNot Nothing Then
            Dim cols = SplitTop(m.Groups(2).Value, ","c)
            Dim vals = SplitTop(m.Groups(3).Value, ","c)
            For i = 0 To Math.Min(cols.Count, vals.Count) - 1
                ' An empty string literal bound for a numeric or boolean column becomes 0,
                ' matching SQL Server's conversion of '' to 0 for int columns.
                If Regex.IsMatch(vals(i), "^\s*\x01\d+\x02\s*$") AndAlso LitValue(vals(i)) = "" Then
                    Dim t = ColumnType(LitValue(m.Groups(1).Value), LitValue(cols(i)))
                    If t IsNot Nothing AndAlso Regex.IsMatch(t, "int|numeric|double|real|boolean") Then vals(i) = "0"
                End If
            Next
            s = s.Substring(0, m.Groups(3).Index) & String.Join(",", vals) & s.Substring(m.Groups(3).Index + m.Groups(3).Length)
        End If
        ' A view column made from a string literal compares without case, as on SQL Server ('Local Purchase').
        If Regex.IsMatch(s, "^CREATE\s+VIEW\b", Opts) Then s = Regex.Replace(s, "(?<!\bLIKE\s*)\x01\d+\x02", "CAST($0 AS citext)", Opts)
        st.Sql = Finish(s)
        Return st
    End Function

    Private Shared Function Escapes(s As String) As String
        Return s.Replace("\n", vbLf).Replace("\t", vbTab).Replace("\r", vbCr)
    End Function

    ' Names: dbo. dropped, db..t and [db]..t to schema db.
    Private Function Names(s As String) As String
        s = Regex.Replace(s, "\.\s*dbo\s*\.", "..", Opts)
        s = Regex.Replace(s, "(?<![\w.\x04])dbo\s*\.(?!\.)", "", Opts)
        Return Regex.Replace(s, "(" & ID & ")?\.\.(" & ID & ")", Function(m)
            Dim table = m.Groups(2).Value
            If Not m.Groups(1).Success Then Return table
            Dim schema = """" & LitValue(m.Groups(1).Value).ToLowerInvariant() & """"
            If LitValue(table).ToLowerInvariant() = "sysobjects" Then
                Return "(SELECT name, xtype, id FROM public.sysobjects_all WHERE sch = '" & schema.Trim(""""c) & "') sysobjects"
            End If
            Return schema & "." & table
        End Function, Opts)
    End Function

    ' Rewrites inside any statement, then the literals go back.
    Private Function Finish(s As String) As String
        s = Regex.Replace(s, "\bWITH\s*\(\s*NOLOCK\s*\)", "", Opts)
        Dim top = Regex.Match(s, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?", Opts)
        If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
        Do
            Dim cm = Regex.Matches(s, "\bconvert\s*\(", Opts)
            If cm.Count = 0 Then Exit Do
            Dim c = cm(cm.Count - 1)
            Dim close = MatchParen(s, c.Index + c.Length - 1)
            Dim args = SplitTop(s.Substring(c.Index + c.Length, close - c.Index - c.Length), ","c)
            Dim tm = Regex.Match(args(0).Trim(), "^(" & ID & ")\s*(?:\(\s*(\w+)\s*\))?$", Opts)
            Dim typ = LitValue(tm.Groups(1).Value).ToLowerInvariant()
            Dim size = tm.Groups(2).Value
            Dim expr = String.Join(",", args.Skip(1).Take(1))
            Dim rep As String
            If Regex.IsMatch(typ, "^n?(var)?char$|^n?text$") Then
                rep = If(args.Count > 2, "public.tsql_str(" & expr & ", " & args(2) & ")", "CAST(" & expr & " AS text)")
                If IsNumeric(size) Then rep = "left(" & rep & ", " & size & ")"
                rep = "CAST(" & rep & " AS citext)"
            Else
                rep = "CAST(" & expr & " AS " & MapType(typ, If(size = "", "", "(" & size & ")")) & ")"
            End If
            s = s.Substring(0, c.Index) & rep & s.Substring(close + 1)
        Loop
        s = Regex.Replace(s, "\b(NOT\s+)?LIKE\s+(\x01\d+\x02)", Function(m)
            Dim pattern = LitValue(m.Groups(2).Value)
            If Not pattern.Contains("[") Then Return m.Value
            Dim rx As New StringBuilder("^")
            Dim inClass = False
            For Each ch In pattern
                If inClass Then
                    rx.Append(ch)
                    If ch = "]"c Then inClass = False
                ElseIf ch = "["c Then
                    rx.Append(ch) : inClass = True
                ElseIf ch = "%"c Then
                    rx.Append(".*")
                ElseIf ch = "_"c Then
                    rx.Append(".")
                Else
                    rx.Append(Regex.Escape(ch.ToString()))
                End If
            Next
            rx.Append("$")
            Return If(m.Groups(1).Success, "!~ ", "~ ") & Add("'" & rx.ToString().Replace("'", "''") & "'", Nothing, 1)
        End Function, Opts)
        s = Regex.Replace(s, "\bAS\s+(datetime2?|smalldatetime)\b", "AS timestamp", Opts)
        s = Regex.Replace(s, "\bAS\s+n(varchar|char)\b", "AS $1", Opts)
        s = Regex.Replace(s, "\bAS\s+tinyint\b", "AS smallint", Opts)
        Return Unmask(s)
    End Function

    Private Function ColumnDef(d As String) As String
        d = Regex.Replace(d, "\b(NON)?CLUSTERED\b", "", Opts)
        If Regex.IsMatch(d, "^\s*(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", Opts) Then Return d.Trim()
        Dim m = Regex.Match(d, "^\s*(" & ID & ")\s+(" & ID & ")\s*(\([^)]*\))?(.*)$", Opts)
        If Not m.Success Then Return d.Trim()
        Dim typ = LitValue(m.Groups(2).Value).ToLowerInvariant()
        ' IDENTITY seed and increment are discarded, so numbering always starts at 1 and steps by
        ' 1.
        Dim rest = Regex.Replace(m.Groups(4).Value, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", Opts)
        rest = Regex.Replace(rest, "\bCOLLATE\s+\w+", "", Opts)
        ' A timestamp or rowversion column becomes a nullable bigint with no automatic value,
        ' whereas SQL Server fills it on every insert and update.
        If typ = "timestamp" OrElse typ = "rowversion" Then rest = Regex.Replace(rest, "\bNOT\s+NULL\b", "", Opts)
        Return m.Groups(1).Value & " " & MapType(typ, m.Groups(3).Value) & " " & rest.Trim()
    End Function

    Private Shared Function MapType(t As String, args As String) As String
        Select Case t
            Case "int", "integer" : Return "int"
            Case "bigint", "smallint" : Return t
            Case "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            Case "float", "double" : Return "float8"
            Case "real" : Return "real"
            Case "decimal", "numeric" : Return "numeric" & args
            Case "money", "smallmoney" : Return "numeric(19,4)"
            ' All character types become citext without their lengths, so comparisons ignore case
            ' and overlong values are stored where SQL Server would refuse them.
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" : Return "citext"
            ' date becomes timestamp, so such columns can keep a time part.
            Case "datetime", "datetime2", "smalldatetime", "date" : Return "timestamp"
            Case "uniqueidentifier" : Return "uuid"
            Case "timestamp", "rowversion" : Return "bigint"
            Case "binary", "varbinary", "image" : Return "bytea"
            Case Else : Return t & args
        End Select
    End Function
End Class
