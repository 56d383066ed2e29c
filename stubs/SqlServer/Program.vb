' A stand-in for Microsoft SQL Server, which can't be had here: it speaks the TDS protocol that
' System.Data.SqlClient uses, on 127.0.0.1, and keeps its data in SQLite (Mono.Data.Sqlite).
' Usage: mono SqlServerStandIn.exe PORT SCHEMA.sql

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT SCHEMA.sql")
            Return 2
        End If
        Dim database As New Database(File.ReadAllText(args(1)))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Dim sessionNo = 0
        Do
            Dim client = listener.AcceptTcpClient()
            sessionNo += 1
            Dim session As New TdsSession(client, database, sessionNo)
            Dim thread As New Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function
End Module
