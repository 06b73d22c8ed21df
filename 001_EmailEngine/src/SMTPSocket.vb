Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One SMTP connection to a mail server: lines go out with CRLF, replies come back as their
''' three-digit code. Made by SMTPRecord.connect, which reads the greeting into errorCode.
''' </summary>
Public Class SMTPSocket
    ''' <summary>
    ''' Connected: a 220 greeting. ServiceUnavailable: a 421 greeting. Failed: no connection, or
    ''' any other greeting.
    ''' </summary>
    Public Enum Status
        Connected
        ServiceUnavailable
        Failed
    End Enum

    'Connect, read and write timeout in ms.
    Public Shared TIMEOUT As Integer = 30000

    Public errorCode As Status = Status.Failed
    Private host As String
    Private client As TcpClient
    Private reader As StreamReader
    Private stream As NetworkStream

    Public Sub New(ByVal nHost As String, ByVal port As Integer)
        host = nHost
        Try
            client = New TcpClient()
            Dim ar As IAsyncResult = client.BeginConnect(host, port, Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(TIMEOUT) Then
                Log.LogError(String.Format("Connecting to {0}:{1} timed out.", host, port))
                close()
                Exit Sub
            End If
            client.EndConnect(ar)
            client.ReceiveTimeout = TIMEOUT
            client.SendTimeout = TIMEOUT
            stream = client.GetStream()
            reader = New StreamReader(stream, Encoding.UTF8)

            Select Case response()
                Case 220
                    errorCode = Status.Connected
                Case 421
                    errorCode = Status.ServiceUnavailable
            End Select
        Catch ex As Exception
            Log.LogError(String.Format("Could not connect to {0}:{1}. {2}", host, port, ex.Message))
        End Try
        If errorCode <> Status.Connected Then close()
    End Sub

    ''' <summary>
    ''' Writes text and a CRLF; with encode set the text goes quoted-printable, whose lines end
    ''' with CRLF already. False on a socket error.
    ''' </summary>
    Public Function send(ByVal text As String, Optional ByVal encode As Boolean = False) As Boolean
        Try
            If encode Then
                text = QuotedPrintable.Encode(text.ToCharArray())
            Else
                text &= vbCrLf
            End If
            If SMTPRecord.LOG_VERBOSE Then Log.LogError(String.Format("{0} << {1}", host, text.TrimEnd()))
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            stream.Write(bytes, 0, bytes.Length)
            Return True
        Catch ex As Exception
            Log.LogError(String.Format("Sending to {0} failed. {1}", host, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the server's next reply, every line of a multi-line one ("250-..." up to "250 ..."),
    ''' and returns its code. A lost connection, a timeout or text that is no reply gives 999,
    ''' above 600, which the sender retries.
    ''' </summary>
    Public Function response() As Integer
        Try
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return 999
                If SMTPRecord.LOG_VERBOSE Then Log.LogError(String.Format("{0} >> {1}", host, line))
                Dim code As Integer
                If line.Length < 3 OrElse Not Integer.TryParse(line.Substring(0, 3), code) Then Return 999
                If line.Length = 3 OrElse line(3) <> "-"c Then Return code
            Loop
        Catch ex As Exception
            Log.LogError(String.Format("No reply from {0}. {1}", host, ex.Message))
            Return 999
        End Try
    End Function

    'Ends the session with QUIT where it is open, then closes the connection.
    Public Sub close()
        Try
            If errorCode = Status.Connected AndAlso client.Connected AndAlso send("QUIT") Then response()
        Catch
        End Try
        If client IsNot Nothing Then client.Close()
    End Sub
End Class
