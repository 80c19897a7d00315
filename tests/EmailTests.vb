Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class EmailTests

    ' Answers one SMTP conversation on 127.0.0.1:25 and gives back the message's lines.
    Private Shared Function Receive(ByVal listener As TcpListener) As String
        Dim received As String = ""
        Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
            writer.AutoFlush = True
            writer.NewLine = vbCrLf
            writer.WriteLine("220 localhost")
            Dim inData As Boolean = False
            Dim line As String = reader.ReadLine()
            ' The loop ends on QUIT only outside DATA, so a body line that starts with QUIT is
            ' kept as text; it also ends when the client closes the stream.
            Do Until line Is Nothing OrElse (Not inData AndAlso line.StartsWith("QUIT"))
                If inData Then
                    ' A line holding only "." ends the message; the server then sends 250 and goes
                    ' back to reading commands.
                    inData = line <> "."
                    If inData Then received &= line & vbLf Else writer.WriteLine("250 OK")
                ElseIf line.StartsWith("DATA") Then
                    inData = True
                    writer.WriteLine("354 Go on")
                Else
                    writer.WriteLine("250 OK")
                End If
                line = reader.ReadLine()
            Loop
            writer.WriteLine("221 Bye")
        End Using
        Return received
    End Function

    <Fact>
    Public Sub SendEmailUsesTheDefaultsAndAnswersFalseWhenItFails()
        Assert.False(Email.SendEmail("to@localhost", "Hello", smtpServer:="127.0.0.2"))
        Dim listener As New TcpListener(IPAddress.Loopback, 25)
        listener.Start()
        Try
            Dim server = Task.Run(Function() Receive(listener))
            Assert.True(Email.SendEmail("to@localhost", "Hello there"))
            ' The 10-second limit makes a stalled conversation fail the test instead of hanging
            ' it.
            Assert.True(server.Wait(10000))
            ' Neither a sender nor a subject was passed, so these lines show the defaults.
            Assert.Contains("From: <sender@localhost>", server.Result)
            Assert.Contains("Subject: belriNix test", server.Result)
            Assert.Contains("Hello there", server.Result)
        Finally
            listener.Stop()
        End Try
    End Sub

End Class
