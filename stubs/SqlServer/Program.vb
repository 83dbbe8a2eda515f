' Stand-in for SQL Server: listens on 127.0.0.1 for TDS and runs each connection on PostgreSQL, written for VATGenerator's calls only.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: SqlServer <tds port> <sa password> <Npgsql connection string>")
            Environment.Exit(2)
        End If
        AppContext.SetSwitch("Npgsql.EnableSqlRewriting", False)
        Session.Password = args(1)
        Session.ConnectionString = args(2)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module
