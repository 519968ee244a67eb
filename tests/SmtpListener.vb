Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Test helper: an SMTP listener on 127.0.0.1 that takes one session and keeps all the client
''' sent in it.
''' </summary>
Friend Class SmtpListener

    ''' <summary>
    ''' Port 0 lets the system pick a free port; Port reads back the one chosen.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly session As Threading.Tasks.Task(Of String)

    Public Sub New()
        listener.Start()
        ' Accepting starts at once on a pool thread, so a client can connect while the test is
        ' still inside its blocking send call.
        session = Threading.Tasks.Task.Run(AddressOf Receive)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>What the client sent, once it has quit.</summary>
    Public Function Received() As String
        ' The timeout turns a client that never connects or never quits into a clear failure
        ' instead of a hang.
        If Not session.Wait(30000) Then Throw New TimeoutException("no SMTP session")
        Return session.Result
    End Function

    Private Function Receive() As String
        Dim dialogue As New StringBuilder
        ' Only one client is accepted; the listener is stopped afterwards, so a second session
        ' cannot connect.
        Using client As TcpClient = listener.AcceptTcpClient()
            Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
            Dim writer As New StreamWriter(client.GetStream(), Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim inData As Boolean = False
            ' An SMTP server speaks first, so the greeting goes out before anything is read.
            writer.WriteLine("220 localhost")
            Do
                Dim line As String = reader.ReadLine()
                ' The client closed without QUIT; what was received so far is returned.
                If line Is Nothing Then Exit Do
                dialogue.AppendLine(line)
                If inData Then
                    ' Inside DATA, lines are message text and get no reply; only a lone "." ends
                    ' the message.
                    If line = "." Then
                        inData = False
                        writer.WriteLine("250 OK")
                    End If
                ElseIf line.ToUpper() = "DATA" Then
                    inData = True
                    writer.WriteLine("354 Go on")
                ElseIf line.ToUpper() = "QUIT" Then
                    writer.WriteLine("221 Bye")
                    Exit Do
                Else
                    ' Any other command, such as EHLO, MAIL FROM or RCPT TO, is simply accepted.
                    writer.WriteLine("250 OK")
                End If
            Loop
        End Using
        listener.Stop()
        Return dialogue.ToString()
    End Function

End Class
