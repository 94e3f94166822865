' SQL Server stand-in: entry point. Stands in for a SQL Server instance: listens for TDS on
' 127.0.0.1 and runs each batch through the T-SQL engine on SQLite (Engine*.vb).
' Usage: SqlServer --port N --db FILE --schema FILE   (port default: $SQLSTANDIN_PORT, else 14330)
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Function Main(args As String()) As Integer
        Dim port As Integer = 14330
        Dim envPort As String = Environment.GetEnvironmentVariable("SQLSTANDIN_PORT")
        If Not String.IsNullOrEmpty(envPort) Then port = Integer.Parse(envPort)
        Dim dbFile As String = "ifm.sqlite", schemaFile As String = Nothing
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--db" : dbFile = args(i + 1)
                Case "--schema" : schemaFile = args(i + 1)
            End Select
        Next

        Dim engine As New SqlEngine(dbFile, schemaFile)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Console.Out.Flush()

        Dim spid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            spid += 1
            Dim conn As New TdsConnection(client, engine, CUShort(spid Mod 60000))
            Dim t As New Thread(AddressOf conn.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

End Module
