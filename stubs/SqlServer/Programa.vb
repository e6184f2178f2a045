' Stand-in for SQL Server: listens on 127.0.0.1 (port from the command line, 1433 by default),
' speaks TDS 7.4 without encryption and hands every statement to PostgreSQL through Npgsql.
' PG_CONNECTION names the PostgreSQL server (host, user, password); each Initial Catalog is its
' own PostgreSQL database, created on first use.

Module Programa
    Sub Main(args As String())
        Dim puerto As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim pg As String = If(Environment.GetEnvironmentVariable("PG_CONNECTION"), "Host=127.0.0.1;Username=postgres;Password=postgres")
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & puerto)
        Do
            Dim s As New Sesion(escucha.AcceptTcpClient(), pg)
            Dim hilo As New Threading.Thread(AddressOf s.Atender) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub
End Module
