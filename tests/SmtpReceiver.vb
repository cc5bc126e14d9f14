Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' Test helper: takes one SMTP session on the loopback port of the test config's mail settings
''' and gives what the client sent.
''' </summary>
Public Class SmtpReceiver
    ''' <summary>
    ''' The port is fixed on loopback, so only one receiver can listen at a time; a second one
    ''' started before the first has stopped fails at Start.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 14325)
    Public ReadOnly Session As Task(Of String)

    Public Sub New()
        ' The listener starts before the background task, so a client that connects right after
        ' New waits in the backlog instead of being refused.
        Listener.Start()
        ' Session finishes with the transcript once the client sends QUIT or closes the
        ' connection, so reading its result blocks until then.
        Session = Task.Run(Function() Receive())
    End Sub

    Private Function Receive() As String
        Using Client As TcpClient = Listener.AcceptTcpClient(), Reader As New StreamReader(Client.GetStream()), Writer As New StreamWriter(Client.GetStream())
            Dim Transcript As New Text.StringBuilder
            ' Each reply must reach the client at once; a buffered reply would leave the client
            ' waiting.
            Writer.AutoFlush = True
            Writer.Write("220 localhost" & vbCrLf)
            Dim InData As Boolean = False
            Do
                Dim Line As String = Reader.ReadLine()
                ' The client closed without QUIT, so the loop ends and the lines so far are
                ' returned.
                If Line Is Nothing Then Exit Do
                Transcript.AppendLine(Line)
                If InData Then
                    ' Inside the message body, only a lone dot ends it and gets a reply; every
                    ' other line, even one starting with DATA or QUIT, is body text.
                    If Line = "." Then InData = False : Writer.Write("250 queued" & vbCrLf)
                ElseIf Line.StartsWith("DATA") Then
                    InData = True
                    Writer.Write("354 go on" & vbCrLf)
                ElseIf Line.StartsWith("QUIT") Then
                    Writer.Write("221 bye" & vbCrLf)
                    Exit Do
                Else
                    Writer.Write("250 OK" & vbCrLf)
                End If
            Loop
            ' Stopping frees the port for the next receiver.
            Listener.Stop()
            Return Transcript.ToString
        End Using
    End Function
End Class
