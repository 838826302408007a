' SQL Server stand-in (not SQL Server): a small TDS server on 127.0.0.1 that keeps its data in an
' in-memory SQLite database. It speaks the part of the TDS protocol that System.Data.SqlClient uses
' for the library's commands. Usage: SqlServerStandIn <port> [script.sql ...]; the scripts (the
' schema first) run at start.
Module Program

    Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> [script.sql ...]")
            Return 2
        End If
        Dim db As New SqliteBackend()
        For i As Integer = 1 To args.Length - 1
            db.RunScript(File.ReadAllText(args(i)))
        Next
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), db)
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

End Module
