' Stand-in for SQL Server, not SQL Server: listens on 127.0.0.1 at the port given on the command
' line and answers each client in a TdsSession. Every session shares one in-memory SQLite database,
' kept for the server's life; the database named at login is not looked at, nor is the password.
Module Program
    Sub Main(ByVal args As String())
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Integer.Parse(args(0)))
        Dim db As New SqliteConnection("Data Source=:memory:")
        db.Open()
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1,{0}", args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client.GetStream(), db)
            Call New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub
End Module
