' Stand-in for SQL Server, which cannot be had here. It listens on the loopback port of
' SqlServer.settings, speaks the part of TDS that Mono's SqlClient uses to run stored procedures,
' and hands every call on to the PostgreSQL database of the same settings (see TdsSession).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main()
        Dim Settings As New Dictionary(Of String, String)
        For Each Line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "SqlServer.settings"))
            If Line.Contains("="c) Then Settings(Line.Substring(0, Line.IndexOf("="c)).Trim) = Line.Substring(Line.IndexOf("="c) + 1).Trim
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Settings("Port")))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Settings("Port"))
        Do
            Dim Session As New TdsSession(Listener.AcceptTcpClient(), Settings("PostgreSql"))
            Dim Worker As New Thread(AddressOf Session.Run) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub
End Module
