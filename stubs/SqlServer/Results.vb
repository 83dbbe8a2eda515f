' Stand-in for SQL Server: result sets read from PostgreSQL and written as TDS COLMETADATA/ROW tokens, written for VATGenerator's calls only.
Imports System.Text
Imports Npgsql

Public Class ResultSet
    Public Names As New List(Of String)
    Public Kinds As New List(Of String)
    Public Rows As New List(Of Object())

    ' Reads the current result of the reader; PG's .NET types decide the TDS types.
    Public Shared Function Read(r As NpgsqlDataReader) As ResultSet
        Dim rs As New ResultSet()
        For i = 0 To r.FieldCount - 1
            rs.Names.Add(r.GetName(i))
            Dim t As Type = Nothing
            Try
                t = r.GetFieldType(i)
            Catch
            End Try
            ' Types not listed, such as Guid, go out as nvarchar text, where SQL Server would send
            ' its own type.
            Dim k = "nvarchar"
            If t Is GetType(Short) OrElse t Is GetType(Byte) Then k = "int2"
            If t Is GetType(Integer) Then k = "int4"
            If t Is GetType(Long) Then k = "int8"
            ' Decimal goes out as an 8-byte float, so digits a double cannot hold are lost; SQL
            ' Server sends decimal columns as exact decimals.
            If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then k = "float"
            If t Is GetType(Boolean) Then k = "bit"
            If t Is GetType(DateTime) OrElse t Is GetType(DateOnly) OrElse t Is GetType(DateTimeOffset) Then k = "datetime"
            rs.Kinds.Add(k)
        Next
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            For i = 0 To r.FieldCount - 1
                Dim v As Object = Nothing
                If Not r.IsDBNull(i) Then
                    Try
                        v = r.GetValue(i)
                    Catch
                        v = r.GetFieldValue(Of String)(i)
                    End Try
                End If
                If v IsNot Nothing AndAlso rs.Kinds(i) = "nvarchar" Then
                    Dim s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                    If s.Length > 4000 Then rs.Kinds(i) = "nvarmax"
                    v = s
                End If
                row(i) = v
            Next
            rs.Rows.Add(row)
        End While
        Return rs
    End Function

    Public Shared Sub TypeInfo(w As TokenWriter, kind As String)
        Select Case kind
            Case "int2" : w.B(&H26) : w.B(2)
            Case "int4" : w.B(&H26) : w.B(4)
            Case "int8" : w.B(&H26) : w.B(8)
            Case "float" : w.B(&H6D) : w.B(8)
            Case "bit" : w.B(&H68) : w.B(1)
            Case "datetime" : w.B(&H6F) : w.B(8)
            Case "nvarmax" : w.B(&HE7) : w.U16(&HFFFF) : w.Bytes(TokenWriter.Collation)
            Case Else : w.B(&HE7) : w.U16(8000) : w.Bytes(TokenWriter.Collation)
        End Select
    End Sub

    Public Shared Sub Value(w As TokenWriter, kind As String, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case "int2", "int4", "int8", "float", "bit", "datetime"
                If isNull Then w.B(0) : Return
                Select Case kind
                    Case "int2" : w.B(2) : w.U16(CInt(Convert.ToInt16(v)))
                    Case "int4" : w.B(4) : w.U32(Convert.ToInt32(v))
                    Case "int8" : w.B(8) : w.U64(Convert.ToInt64(v))
                    Case "float" : w.B(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                    Case "bit" : w.B(1) : w.B(If(Convert.ToBoolean(v), 1, 0))
                    Case "datetime"
                        Dim d As DateTime
                        If TypeOf v Is DateOnly Then
                            d = CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                        ElseIf TypeOf v Is DateTimeOffset Then
                            d = CType(v, DateTimeOffset).LocalDateTime
                        Else
                            d = CDate(v)
                        End If
                        w.B(8)
                        w.U32((d.Date - New DateTime(1900, 1, 1)).Days)
                        w.U32(CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End Select
            Case "nvarmax"
                If isNull Then w.U64(-1) : Return
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                w.U64(b.Length)
                If b.Length > 0 Then w.U32(b.Length) : w.Bytes(b)
                w.U32(0)
            Case Else
                If isNull Then w.U16(&HFFFF) : Return
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                w.U16(b.Length) : w.Bytes(b)
        End Select
    End Sub

    Public Sub Write(w As TokenWriter)
        w.B(&H81) : w.U16(Names.Count)
        For i = 0 To Names.Count - 1
            ' Every column is flagged nullable with user type 0, whatever the PostgreSQL column
            ' allows; SQL Server sets the flag from each column's definition.
            w.U32(0) : w.U16(1)
            TypeInfo(w, Kinds(i))
            w.BVarchar(Names(i))
        Next
        For Each row In Rows
            w.B(&HD1)
            For i = 0 To Names.Count - 1
                Value(w, Kinds(i), row(i))
            Next
        Next
    End Sub
End Class
