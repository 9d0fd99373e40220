' Stand-in for SQL Server: a TDS server on loopback for the site's SqlClient, which hands the SQL to
' a local PostgreSQL. Usage:
'   SqlServer --port 14330 --postgres "Host=/path/to/socket;Username=postgres" --database TALVITRAData --schema schema.sql
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)
        For i = 0 To args.Length - 2 Step 2
            options(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim port = Integer.Parse(options("port"))
        Dim database As New Database(options("postgres"), options("database"))
        database.Create(options("postgres"), options("schema"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port)
        While True
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim connection As New TdsConnection(client, database)
            Dim worker As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            worker.Start()
        End While
        Return 0
    End Function
End Module
