' Stand-in for SQL Server (a small TDS server on PostgreSQL), not the real thing.
' It speaks only as much TDS as System.Data.SqlClient needs and hands every statement to
' PostgreSQL: each SQL Server database is a schema of the same name in lower case.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main() As Integer
        Dim portText = Environment.GetEnvironmentVariable("OACS_TDS_PORT")
        Dim port = If(String.IsNullOrEmpty(portText), 11433, Integer.Parse(portText))
        Dim pg = Environment.GetEnvironmentVariable("OACS_PG_CONNECTION")
        If String.IsNullOrEmpty(pg) Then pg = "Host=127.0.0.1;Port=55432;Username=postgres;Database=oacs_server"

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TdsServer (SQL Server stand-in) listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New Session(client, pg)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
