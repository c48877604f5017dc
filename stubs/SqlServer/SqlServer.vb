' Stand-in for Microsoft SQL Server, which cannot be had here: a console program that speaks TDS
' 7.4 to System.Data.SqlClient on 127.0.0.1 and hands the SQL on to SQLite (Mono.Data.Sqlite).
' Start: mono SqlServer.exe <port> <database file> <schema script>
' A new database file gets the schema script run into it first; the script's stored procedures
' are kept by the stand-in on every start.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module SqlServer
    Public Sub Main(ByVal args As String())
        Dim engine As New SqlEngine(args(1), args(2))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", database " & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Call New TdsSession(client, engine).Run())
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module
