Imports DnsClient

''' <summary>
''' Finds each domain's mail server and counts the connections held per domain, so that no domain
''' gets more than MAX_CONNECTIONS at once.
''' </summary>
Public Class SMTPRecord
    Public Shared MAX_CONNECTIONS As Integer = 2
    'How many times connecting is tried again after every mail server of a domain failed.
    Public Shared MAX_RETRIES As Integer = 1
    Public Shared SMTP_PORT As Integer = 25
    'Logs each SMTP dialogue line.
    Public Shared LOG_VERBOSE As Boolean = False

    'Domain -> connections held.
    Private Shared connections As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns Nothing while the domain already holds MAX_CONNECTIONS. Otherwise tries the
    ''' domain's mail servers (MX records, lowest preference first, else the domain itself) and
    ''' returns the first connected socket, which holds a slot until dropConnection; when none
    ''' connects, the slot is freed and the socket's errorCode is ServiceUnavailable if a server
    ''' greeted with 421, else Failed.
    ''' </summary>
    Public Shared Function connect(ByVal domain As String) As SMTPSocket
        SyncLock connections
            Dim held As Integer = 0
            connections.TryGetValue(domain, held)
            If held >= MAX_CONNECTIONS Then Return Nothing
            connections(domain) = held + 1
        End SyncLock

        Dim hosts As List(Of String) = mailServers(domain)
        Dim socket As SMTPSocket = Nothing
        Dim unavailable As Boolean = False
        For attempt As Integer = 0 To MAX_RETRIES
            For Each host As String In hosts
                socket = New SMTPSocket(host, SMTP_PORT)
                If socket.errorCode = SMTPSocket.Status.Connected Then Return socket
                unavailable = unavailable OrElse socket.errorCode = SMTPSocket.Status.ServiceUnavailable
            Next
        Next

        If unavailable Then socket.errorCode = SMTPSocket.Status.ServiceUnavailable
        Log.LogError(String.Format("Could not connect to a mail server of domain ({0}).", domain))
        dropConnection(domain)
        Return socket
    End Function

    'Frees one connection slot of the domain.
    Public Shared Sub dropConnection(ByVal domain As String)
        SyncLock connections
            Dim held As Integer = 0
            If connections.TryGetValue(domain, held) Then
                If held > 1 Then connections(domain) = held - 1 Else connections.Remove(domain)
            End If
        End SyncLock
    End Sub

    'MX hosts of the domain, lowest preference first; the domain itself when it has none.
    Private Shared Function mailServers(ByVal domain As String) As List(Of String)
        Dim hosts As New List(Of String)
        Try
            Dim result As IDnsQueryResponse = New LookupClient().Query(domain, QueryType.MX)
            For Each mx In result.Answers.MxRecords().OrderBy(Function(r) r.Preference)
                hosts.Add(mx.Exchange.Value.TrimEnd("."c))
            Next
        Catch ex As Exception
            If LOG_VERBOSE Then Log.LogError(String.Format("MX look-up of ({0}) failed. {1}", domain, ex.Message))
        End Try
        If hosts.Count = 0 Then hosts.Add(domain)
        Return hosts
    End Function
End Class
