Imports System.Data.SqlClient

''' <summary>
''' Connection to one database of the SQL Server named by INSTANCE, as sa with Pwd. Every method
''' throws on failure, so the caller sees a failed query.
''' </summary>
Public Class classConnection
    Private strConnection As String
    Private objConnection As SqlConnection

    Public Sub New(ByVal strDatabase As String)
        strConnection = "Data Source=" & INSTANCE & ";Initial Catalog=" & strDatabase & ";User ID=sa;Password=" & Pwd
        objConnection = New SqlConnection(strConnection)
    End Sub

    ''' <summary>
    ''' A command on the shared connection, or on the transaction's when one is given.
    ''' </summary>
    Private Function OpenCommand(ByVal strSql As String, ByVal objTran As SqlTransaction, ByVal iTimeout As Integer) As SqlCommand
        Dim cmd As New SqlCommand(strSql, objConnection, objTran)
        If objTran IsNot Nothing Then cmd.Connection = objTran.Connection
        cmd.CommandTimeout = iTimeout
        If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
        Return cmd
    End Function

    Private Sub CloseConnection(ByVal blnClose As Boolean, ByVal objTran As SqlTransaction)
        If blnClose And objTran Is Nothing Then objConnection.Close()
    End Sub

    Public Function ExecuteQry(ByVal strSql As String, ByVal blnClose As Boolean, Optional ByVal objTran As SqlTransaction = Nothing, Optional ByVal iTimeout As Integer = 30) As Integer
        Try
            Return OpenCommand(strSql, objTran, iTimeout).ExecuteNonQuery()
        Finally
            CloseConnection(blnClose, objTran)
        End Try
    End Function

    ''' <summary>
    ''' The rows of a query; a statement that returns no rows gives an empty table.
    ''' </summary>
    Public Function GetDataTable(ByVal strSql As String, Optional ByVal objTran As SqlTransaction = Nothing) As DataTable
        Dim dt As New DataTable
        Try
            Call New SqlDataAdapter(OpenCommand(strSql, objTran, 30)).Fill(dt)
            Return dt
        Finally
            CloseConnection(True, objTran)
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row, Nothing when there is no row or the value is NULL.
    ''' </summary>
    Public Function GetValueFromTbl(ByVal strSql As String, ByVal blnClose As Boolean, Optional ByVal objTran As SqlTransaction = Nothing, Optional ByVal iTimeout As Integer = 30) As Object
        Try
            Dim objValue As Object = OpenCommand(strSql, objTran, iTimeout).ExecuteScalar()
            If IsDBNull(objValue) Then Return Nothing
            Return objValue
        Finally
            CloseConnection(blnClose, objTran)
        End Try
    End Function

    ''' <summary>
    ''' A command on a new, closed connection to the same database, for the caller to open.
    ''' </summary>
    Public Function getCommand() As SqlCommand
        Return New SqlCommand With {.Connection = New SqlConnection(strConnection)}
    End Function
End Class
