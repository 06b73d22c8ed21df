Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Scripted SMTP server for the tests on a free local port: greets with Greeting, refuses RCPT TO
''' addresses starting "refused" with 550 and "busy" with 451, accepts the rest, and keeps each
''' session's accepted recipients, AUTH line and message text.
''' </summary>
Public Class SmtpServer
    Implements IDisposable

    Public Class Session
        Public Recipients As New List(Of String)
        Public Auth As String
        Public Data As String
    End Class

    Public ReadOnly Sessions As New List(Of Session)
    Public ReadOnly Port As Integer
    Public Greeting As String = "220 test ESMTP"
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        ' Port 0 has the system pick a free loopback port; the chosen port is read back from
        ' LocalEndpoint so tests can connect to it.
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' A background thread keeps the accept loop from holding the test process open after the
        ' tests end.
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>
    ''' Each connection gets its own background thread. The loop ends only when Dispose stops the
    ''' listener: AcceptTcpClient then throws, and the empty Catch swallows it.
    ''' </summary>
    Private Sub Accept()
        Try
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
            Loop
        Catch
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        ' The session is built before the greeting but recorded only when the greeting starts with
        ' "220". With any other greeting the connection closes after that one line and leaves no
        ' entry in Sessions.
        Dim s As New Session
        Using client
            Dim r As New StreamReader(client.GetStream())
            Dim w As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            w.WriteLine(Greeting)
            If Not Greeting.StartsWith("220") Then Return
            ' Sessions is shared by every connection thread, so adding to it is done under its
            ' lock.
            SyncLock Sessions
                Sessions.Add(s)
            End SyncLock
            Do
                Dim line As String = r.ReadLine()
                If line Is Nothing Then Exit Do
                ' Commands are matched case-insensitively, but Auth and the recipient address keep
                ' the client's original case.
                Dim cmd As String = line.ToUpperInvariant()
                If cmd.StartsWith("EHLO") Then
                    ' Both lines of the multi-line EHLO reply go out in one write.
                    w.WriteLine("250-test" & vbCrLf & "250 AUTH PLAIN")
                ElseIf cmd.StartsWith("AUTH") Then
                    s.Auth = line
                    w.WriteLine("235 accepted")
                ElseIf cmd.StartsWith("RCPT") Then
                    ' Takes the text after the first "<" and drops any trailing ">". For "RCPT
                    ' TO:<busy@x>" this gives "busy@x", which gets 451 and is not kept. Without a
                    ' "<", IndexOf returns -1, so the whole line is used.
                    Dim address As String = line.Substring(line.IndexOf("<") + 1).TrimEnd(">"c)
                    If address.StartsWith("refused") Then
                        w.WriteLine("550 no such user")
                    ElseIf address.StartsWith("busy") Then
                        w.WriteLine("451 try later")
                    Else
                        s.Recipients.Add(address)
                        w.WriteLine("250 ok")
                    End If
                ElseIf cmd = "DATA" Then
                    w.WriteLine("354 go ahead")
                    Dim sb As New StringBuilder
                    line = r.ReadLine()
                    ' Every body line is kept as sent, followed by CRLF. The lone "." line ends
                    ' the body and is not stored. A dropped connection also ends it, and then
                    ' whatever was read so far is stored.
                    Do Until line Is Nothing OrElse line = "."
                        sb.Append(line).Append(vbCrLf)
                        line = r.ReadLine()
                    Loop
                    s.Data = sb.ToString()
                    w.WriteLine("250 queued")
                ElseIf cmd = "QUIT" Then
                    w.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Any other command, MAIL FROM included, gets a plain 250.
                    w.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
