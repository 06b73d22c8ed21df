' Holds one outgoing message read from a tblSYS_Emails row and delivers it in one of two ways:
' through the shared SmtpClient in sendCustom when CustomMailServer is set, or by speaking SMTP
' directly over an SMTPSocket to one recipient domain in send. Emails that share a parentID share
' one EmailHeader. getAttachments loads that header's attachment table once, under a lock, and
' both send paths attach whatever it holds. After an attempt, status, errorMsg, retries and
' waitUntil carry the outcome, and Retry encodes repeated temporary failures into status and
' schedules the next try. updateStatus then writes the result to the database, either directly or
' through the group's header.
Imports System.Net.Mail
Imports System.Text
Imports System.IO.Compression

Public Class Email

    ''' <summary>
    ''' Values are stored as integers in SendStatus. Retry stores Failed plus the retry count, so a
    ''' status can go past Failed, and readers treat any value at or above Failed as a failure.
    ''' </summary>
    Public Enum SendStatus
        None
        InProgress
        SentPartial
        SentToAll
        Failed
    End Enum

    Public database As String
    Public toEmail As String
    Public fromEmail As String
    Public ccEmail As String
    Public bccEmail As String
    Public subject As String
    Public body As String
    Public invoiceNumber As String
    Public errorMsg As String
    Public id As Integer
    Public parentID As Integer
    Public retries As Integer
    ''' <summary>
    ''' Tick count (Date.Now.Ticks based) set by send and Retry to now plus a delay. It is 0 when no
    ''' delay is scheduled, which is also how the hard-failure paths and the exhausted-retry case
    ''' leave it.
    ''' </summary>
    Public waitUntil As Long
    ''' <summary>
    ''' Recipients of one domain for send. Accepted ones are removed after a successful DATA, and a
    ''' stored response of 500 or more marks an address that later attempts skip.
    ''' </summary>
    Public recipients As List(Of Recipient)
    ''' <summary>
    ''' Set once any recipient has been removed as delivered, so a later attempt that delivers
    ''' nothing is not reported as Failed.
    ''' </summary>
    Public hasSentOut As Boolean
    Public status As SendStatus

    ''' <summary>
    ''' Shared by all instances and locked around each Send, so custom-server messages go out one at
    ''' a time. It starts as Nothing and must be assigned before sendCustom can succeed.
    ''' </summary>
    Public Shared sender As SmtpClient = Nothing
    ''' <summary>
    ''' Retry schedules at most this many delayed attempts; after that it clears waitUntil instead.
    ''' </summary>
    Public Shared MAX_RETRIES As Integer = 5
    Public Shared MINI_DELAY As Long = TimeSpan.TicksPerMinute
    ''' <summary>
    ''' Delay for temporary problems such as a busy server or an unexpected reply; LONG_DELAY is
    ''' used only when the connection reports Failed.
    ''' </summary>
    Public Shared SHORT_DELAY As Long = 10 * TimeSpan.TicksPerMinute
    Public Shared LONG_DELAY As Long = 20 * TimeSpan.TicksPerMinute

#Region "Constructors"
    Public Sub New(ByVal nDatabase As String, ByVal nID As Integer, ByVal nToEmail As String, ByVal nFromEmail As String, ByVal nCCEmail As String, ByVal nBCCEmail As String, ByVal nSubject As String, ByVal nBody As String, ByVal nInvoiceNumber As String, ByVal nParentID As Integer)
        database = nDatabase
        id = nID

        toEmail = nToEmail
        fromEmail = nFromEmail
        ccEmail = nCCEmail
        bccEmail = nBCCEmail
        subject = nSubject
        body = nBody
        invoiceNumber = nInvoiceNumber
        status = SendStatus.None
        errorMsg = String.Empty
        parentID = nParentID
        waitUntil = 0
        retries = 0
        hasSentOut = False
    End Sub
    ''' <summary>
    ''' Unlike the constructor above, this one takes a fresh parentID from EmailHeader.getNextID, so
    ''' the email starts a group of its own rather than joining an existing header.
    ''' </summary>
    Public Sub New(ByVal nDatabase As String, ByVal nID As Integer, ByVal nToEmail As String, ByVal nFromEmail As String, ByVal nCCEmail As String, ByVal nBCCEmail As String, ByVal nSubject As String, ByVal nBody As String, ByVal nInvoiceNumber As String)
        database = nDatabase
        id = nID

        toEmail = nToEmail
        fromEmail = nFromEmail
        ccEmail = nCCEmail
        bccEmail = nBCCEmail
        subject = nSubject
        body = nBody
        invoiceNumber = nInvoiceNumber
        status = SendStatus.None
        errorMsg = String.Empty
        parentID = EmailHeader.getNextID()
        waitUntil = 0
        retries = 0
        hasSentOut = False
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' With a custom mail server, each email writes its own status. Otherwise the group header
    ''' combines the statuses of every email sharing parentID and writes them. If no header exists
    ''' for parentID, nothing is written and the function ends without a Return, giving False.
    ''' </summary>
    Public Function updateStatus(ByVal srv As DatabaseManager) As Boolean
        If Not IsBlank(CustomMailServer) Then
            Return updateStatus(srv, status)
        Else
            Dim header As EmailHeader = getEmailHeader(parentID)
            If header IsNot Nothing Then
                Return getEmailHeader(parentID).updateStatus(srv)
            End If
        End If
    End Function
    ''' <summary>
    ''' Sets status, then writes it. None writes nothing, InProgress writes only SendStatus, and
    ''' every other value also stamps DateSent and ErrorMessage. A database error is logged and,
    ''' after a short pause, returns False instead of throwing.
    ''' </summary>
    Public Function updateStatus(ByVal srv As DatabaseManager, ByVal nStatus As SendStatus) As Boolean
        status = nStatus

        Dim success As Boolean = True

        'Truncate error message to 1000 chars; ExecuteNonQuery escapes it. tblSYS_Emails.ErrorMessage is varchar(1000)
        errorMsg = errorMsg.Substring(0, Math.Min(errorMsg.Length, 1000))

        Try
            Select Case nStatus
                Case SendStatus.None
                Case SendStatus.InProgress
                    srv.ExecuteNonQuery("UPDATE [{0}].dbo.tblSYS_Emails SET SendStatus = {1} WHERE ID = {2}", database, CInt(status), id)
                Case Else
                    srv.ExecuteNonQuery("UPDATE [{0}].dbo.tblSYS_Emails SET DateSent = GetDate(),SendStatus = {1},ErrorMessage = '{2}' WHERE ID = {3}", database, CInt(status), errorMsg, id)
            End Select
        Catch ex As Exception
            success = False

            Log.LogError(ex)

            Threading.Thread.Sleep(299)
        End Try

        ' Custom-server emails are not combined, so the header is dropped after this single update
        ' whether or not the write succeeded.
        If Not IsBlank(CustomMailServer) Then
            removeEmailHeader(parentID)
        End If

        Return success
    End Function
    ''' <summary>
    ''' Loads the attachment rows for invoiceNumber into the group header, at most once per header.
    ''' Emails with a blank invoice number, or whose header is missing, get no attachments.
    ''' </summary>
    Public Sub getAttachments(ByVal srv As DatabaseManager)
        If IsBlank(invoiceNumber) Then
            Exit Sub
        End If

        Dim header As EmailHeader = getEmailHeader(parentID)

        If header IsNot Nothing Then
            ' Threads of one group wait here while the first loads, so none reads a half-filled table.
            SyncLock header
                If header.attachments IsNot Nothing Then
                    Exit Sub
                End If

                ' Built once per load and used only for rows that need a generated invoice PDF.
                Dim pdfUtility As MelroVex.PdfUtil.Util = New MelroVex.PdfUtil.Util(srv.Server, database, "", "")

                ' Up to 10 tries, 299 ms apart. A failed try resets header.attachments, so the
                ' next try starts from an empty table and later callers never see a partial one.
                For i As Integer = 1 To 10
                    Try
                        header.attachments = New DataTable

                        ' When the invoice PDF table exists, the result holds the invoice's
                        ' non-invoice attachments plus one NewPDF row for the generated invoice,
                        ' whose Attachment is filled below. Otherwise it holds every stored
                        ' attachment for the invoice.
                        srv.ExecuteFill(header.attachments, "IF EXISTS(SELECT 1 FROM [{0}].dbo.sysobjects WHERE name = 'tblAR_Invoices_PDFs' AND type = 'U')" & vbNewLine & _
                                        "EXEC('SELECT CAST(0 AS bit) AS NewPDF,FileName + CASE WHEN isnull(FileExtension,'''') <> '''' THEN ''.'' + FileExtension ELSE '''' END AS FullName,FileName,FileExtension,Attachment,OriginalFileSize FROM [{0}].dbo.tblAR_Invoices_Attachments WHERE IsInvoice = 0 AND InvoiceNumber = {1}" & vbNewLine & _
                                        "UNION ALL" & vbNewLine & _
                                        "SELECT CAST(1 AS bit) AS NewPDF,CAST(inv.InvoiceNumber AS varchar(10)) + ''.pdf'' AS FullName,CAST(inv.InvoiceNumber AS varchar(10)) AS FileName,''pdf'' AS FileExtension,NULL AS Attachment,-(pdf.FileSize / pdf.PageCount) AS OriginalFileSize FROM [{0}].dbo.tblAR_INVOICES AS inv INNER JOIN [{0}].dbo.tblAR_INVOICES_PDFs AS pdf ON inv.PDFID = pdf.ID WHERE inv.InvoiceNumber = {1}')" & vbNewLine & _
                                        "ELSE" & vbNewLine & _
                                        "SELECT CAST(0 AS bit) AS NewPDF,FileName + CASE WHEN isnull(FileExtension,'') <> '' THEN '.' + FileExtension ELSE '' END AS FullName,FileName,FileExtension,Attachment,OriginalFileSize FROM [{0}].dbo.tblAR_Invoices_Attachments WHERE InvoiceNumber = {1}", _
                                        database, CInt(invoiceNumber))
                        Dim pdfBytes As Byte()

                        For Each row As DataRow In header.attachments.Rows
                            If CBool(row("NewPDF")) Then
                                ' The negative OriginalFileSize marks these bytes as uncompressed.
                                ' A 20,000-byte PDF stores -20000, so both send paths attach it as
                                ' is instead of running decompressFile.
                                pdfBytes = pdfUtility.GetInvoicePDFs(New Integer() {invoiceNumber}, True)
                                row("Attachment") = pdfBytes
                                row("OriginalFileSize") = -pdfBytes.Length
                            End If
                        Next

                        Exit For
                    Catch ex As Exception
                        header.attachments = Nothing

                        Log.LogError(ex)
                        ' The last failure is thrown, so the e-mail is marked Failed, not sent
                        ' without its attachments.
                        If i = 10 Then Throw

                        Threading.Thread.Sleep(299)
                    End Try
                Next
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Builds the message with System.Net.Mail and sends it through the shared sender, leaving
    ''' status as SentToAll or Failed. An error while building, such as an address that MailAddress
    ''' rejects, sets Failed without filling errorMsg; only a send error records its text.
    ''' </summary>
    Public Sub sendCustom()
        Dim mail As MailMessage = New MailMessage

        Try
            mail.IsBodyHtml = True
            SyncLock QuotedPrintable.RtfLock
                mail.Body = QuotedPrintable.ConvertToHTML(body)
            End SyncLock
            mail.Subject = subject
            mail.Headers.Add("X-Sender", "WT5.1")

            ' FromAddress, when set, replaces the sender address, while ReplyTo always keeps the
            ' email's own fromEmail so that replies reach it.
            If IsBlank(FromAddress) Then
                mail.From = New MailAddress(fromEmail)
            Else
                mail.From = New MailAddress(FromAddress)
            End If

            mail.ReplyTo = New MailAddress(fromEmail)

            ' One list is refilled for To, CC and BCC in turn; the Clear calls between them keep
            ' one field's addresses out of the next.
            Dim addresses As List(Of Recipient) = New List(Of Recipient)

            Recipient.addRecipients(addresses, toEmail, Nothing, True)
            For Each toAddress As Recipient In addresses
                mail.To.Add(New MailAddress(toAddress.email))
            Next
            addresses.Clear()
            Recipient.addRecipients(addresses, ccEmail, Nothing, True)
            For Each ccAddress As Recipient In addresses
                mail.CC.Add(New MailAddress(ccAddress.email))
            Next
            addresses.Clear()
            Recipient.addRecipients(addresses, bccEmail, Nothing, True)
            For Each bccAddress As Recipient In addresses
                mail.Bcc.Add(New MailAddress(bccAddress.email))
            Next

            Dim header As EmailHeader = getEmailHeader(parentID)

            If header IsNot Nothing AndAlso header.attachments IsNot Nothing Then
                Dim fileStream As IO.MemoryStream

                For Each row As DataRow In header.attachments.Rows
                    ' A positive OriginalFileSize means the stored bytes are gzip-compressed.
                    ' Zero, blank, or negative (generated PDFs) means the bytes are attached
                    ' unchanged.
                    If IsBlank(row("OriginalFileSize"), 0) > 0 Then
                        fileStream = New IO.MemoryStream(decompressFile(DirectCast(row("Attachment"), Byte())))
                    Else
                        fileStream = New IO.MemoryStream(DirectCast(row("Attachment"), Byte()))
                    End If

                    mail.Attachments.Add(New Attachment(fileStream, CStr(row("FullName"))))
                Next
            End If

            Try
                ' A single lock on the shared client serialises sends across threads.
                SyncLock sender
                    sender.Send(mail)

                    status = SendStatus.SentToAll

                    Log.LogError(String.Format("DB ({0}) ID ({1})", database, id))
                End SyncLock
            Catch ex As Exception
                Log.LogError(ex)

                errorMsg = ex.ToString
                ' Trimmed here too, so errorMsg already fits the 1000-character column before
                ' updateStatus runs.
                errorMsg = errorMsg.Substring(0, Math.Min(errorMsg.Length, 1000))
                status = SendStatus.Failed
            End Try
        Catch ex As Exception
            status = SendStatus.Failed
            Log.LogError(ex, True)
        Finally
            mail.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Delivers this email over a raw SMTP connection to its recipients' domain, or to
    ''' CustomMailServer when that is set. It returns False when the attempt must be repeated later
    ''' (status and waitUntil set by Retry) or when HELO or MAIL FROM fails outright. It returns
    ''' True once the exchange finishes or throws, with status derived from how many recipients were
    ''' accepted. recipients must hold at least one entry, because recipients(0) is read before the
    ''' Try.
    ''' </summary>
    Public Function send() As Boolean
        Dim i As Integer = 0
        Dim iCount As Integer
        Dim sentCount As Integer
        Dim domain As String
        Dim hasValidEmail As Boolean = False
        Dim sending As Boolean = False
        Dim socket As SMTPSocket = Nothing
        Dim response As Integer

        ' iCount is fixed here, before any recipient is removed, and is the total that sentCount
        ' is compared with at the end.
        iCount = recipients.Count
        ' check whether domains has at least one email that should not be skipped
        For j As Integer = 0 To iCount - 1
            If recipients(j).response < 500 Then
                hasValidEmail = True
                Exit For
            End If
        Next

        sentCount = 0
        domain = recipients(0).domain
        If Not IsBlank(CustomMailServer) Then
            domain = CustomMailServer
        End If
        Try
            If Not hasValidEmail Then
                Throw Log.EmailError(String.Format("Could not send E-mail to domain ({0}). All recipients in this domain are unsendable.", domain))
            End If

            Dim htmlBody As String
            Dim plainBody As String
            Dim boundary As String
            Dim altBoundary As String

            ' Reset so that from here on it means at least one RCPT TO was accepted in this
            ' attempt.
            hasValidEmail = False
            SyncLock QuotedPrintable.RtfLock
                htmlBody = QuotedPrintable.ConvertToHTML(Me.body)
                plainBody = QuotedPrintable.ConvertToText(Me.body)
            End SyncLock

            socket = SMTPRecord.connect(domain)

            If socket Is Nothing Then
                ' A missing connection waits one second without using up a retry.
                Me.waitUntil = Date.Now.Ticks + TimeSpan.TicksPerSecond
                Return False
            ElseIf socket.errorCode = SMTPSocket.Status.ServiceUnavailable Then
                ' A busy server is retried after SHORT_DELAY; a Failed connection waits
                ' LONG_DELAY.
                Me.Retry(SHORT_DELAY)
                Return False
            ElseIf socket.errorCode = SMTPSocket.Status.Failed Then
                Me.Retry(LONG_DELAY)
                Return False
            Else
                ' From here on, the Finally block closes the socket and drops the domain's
                ' connection record, including on every early Return.
                sending = True
                Dim ccBuilder As New Text.StringBuilder
                Dim toBuilder As New Text.StringBuilder
                Dim addresses As New List(Of Recipient)

                ' Only the To and CC builders feed the header lines below. BCC gets no builder, so
                ' its addresses never appear in the headers.
                Recipient.addRecipients(addresses, toEmail, toBuilder, False)
                Recipient.addRecipients(addresses, ccEmail, ccBuilder, False)
                Recipient.addRecipients(addresses, bccEmail, Nothing, False)
                ' Two random boundaries: boundary separates the body from the attachments in
                ' multipart/mixed, and altBoundary separates the plain and HTML versions in
                ' multipart/alternative.
                boundary = Guid.NewGuid.ToString("N")
                altBoundary = Guid.NewGuid.ToString("N")

                'HELO
                response = 0
                If Not IsBlank(DomainFrom) Then
                    If Not socket.send("HELO " & DomainFrom) Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                Else
                    If Not socket.send("HELO LocalHost") Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                End If
                response = socket.response

                ' A 5xx reply to HELO fails the email at once without using a retry; any other
                ' reply that is not 250 is treated as temporary.
                If response >= 500 AndAlso response < 600 Then
                    waitUntil = 0
                    status = SendStatus.Failed
                    Return False
                ElseIf response <> 250 Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                Log.LogError(String.Format("DB ({0}) ID ({1})", database, id))

                'MAIL FROM
                If IsBlank(FromAddress) Then
                    If Not socket.send("MAIL FROM: <" & Me.fromEmail & ">") Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                Else
                    If Not socket.send("MAIL FROM: <" & FromAddress & ">") Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                End If
                response = socket.response

                ' Same rule as HELO: 5xx is a permanent failure, any other non-250 reply is
                ' retried.
                If response >= 500 AndAlso response < 600 Then
                    Log.LogError(String.Format("From E-mail failed. (Error {0})", response))
                    waitUntil = 0
                    status = SendStatus.Failed
                    Return False
                ElseIf response <> 250 Then
                    Log.LogError(String.Format("From E-mail errored. (Error {0})", response))
                    Return Me.Retry(SHORT_DELAY)
                End If

                'RCPT TO
                Do While i < iCount
                    If recipients(i).response < 500 Then
                        If socket.send("RCPT TO: <" & recipients(i).email & ">") Then
                            response = socket.response
                            If response = 250 OrElse response = 251 Then
                                hasValidEmail = True
                                sentCount += 1
                                'Is Accepted, OK
                            ElseIf response = 421 OrElse response = 451 OrElse response = 452 OrElse response > 600 Then
                                'Not available at this time. Retry
                                Log.LogError(String.Format("E-mail ({0}) could not be sent to at this time. (Error {1})", recipients(i).email, response))
                                Return Me.Retry(SHORT_DELAY)
                            Else
                                'Not an available address
                                Log.LogError(String.Format("E-mail ({0}) could not be sent. (Error {1})", recipients(i).email, response))
                                SyncLock recipients(i)
                                    recipients(i).response = response
                                End SyncLock
                            End If
                        End If
                    End If

                    i += 1
                Loop

                ' No address was accepted. If any stored reply is 4xx, a later attempt may
                ' succeed; otherwise the thrown error is logged below and the attempt ends with
                ' sentCount 0.
                If Not hasValidEmail Then
                    For j As Integer = iCount - 1 To 0 Step -1
                        If recipients(j).response >= 400 AndAlso recipients(j).response < 500 Then
                            hasValidEmail = True
                        End If
                    Next
                    If hasValidEmail Then
                        Return Me.Retry(SHORT_DELAY)
                    Else
                        Throw Log.EmailError(String.Format("Could not send E-mail to domain ({0}). All recipients in this domain are unsendable.", domain))
                    End If
                End If

                'Send DATA
                If Not socket.send("DATA") Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                response = socket.response
                ' 354 is the server's go-ahead for message data; any other reply is retried.
                If response <> 354 Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                'Write headers
                If Not socket.send("Subject: " & Me.subject) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If Not socket.send("From: <" & Me.fromEmail & ">") Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If Not socket.send("To: " & toBuilder.ToString) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If Not socket.send("Reply-To: <" & Me.fromEmail & ">") Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If ccBuilder.Length > 0 AndAlso Not socket.send("CC: " & ccBuilder.ToString) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                'Check attachments
                Dim header As EmailHeader = getEmailHeader(parentID)

                ' With attachments, the message is multipart/mixed and its first part is the
                ' multipart/alternative body. Without them, the alternative block is the top-level
                ' content.
                If header IsNot Nothing AndAlso header.attachments IsNot Nothing AndAlso header.attachments.Rows.Count > 0 Then
                    'Content-Type: multipart/mixed; boundary=--- begin MultiPart Main ---
                    If Not socket.send("Content-Type: multipart/mixed; boundary=_WT5_" & boundary & vbNewLine) Then
                        Return Me.Retry(SHORT_DELAY)
                    End If

                    If Not socket.send("--_WT5_" & boundary) Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                End If

                'Content-Type: multipart/alternative; boundary=--- begin MultiPart Alternative ---
                If Not socket.send("Content-Type: multipart/alternative; boundary=_WT5_" & altBoundary & vbNewLine) Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                '-- Plain text body
                If Not socket.send("--_WT5_" & altBoundary) Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                If Not socket.send("Content-Type: text/plain; Charset=""us-ascii""") Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                If Not socket.send("Content-Transfer-Encoding: quoted-printable" & vbNewLine) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If Not socket.send(plainBody, True) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                '--  Html body
                If Not socket.send("--_WT5_" & altBoundary) Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                If Not socket.send("Content-Type: text/html; Charset=""us-ascii""") Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                If Not socket.send("Content-Transfer-Encoding: quoted-printable" & vbNewLine) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If Not socket.send(htmlBody, True) Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                '-- Close alt
                If Not socket.send("--_WT5_" & altBoundary & "--") Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                ' Each attachment becomes one base64 part, and the same OriginalFileSize sign rule
                ' as in sendCustom decides whether to decompress first.
                If header IsNot Nothing AndAlso header.attachments IsNot Nothing AndAlso header.attachments.Rows.Count > 0 Then
                    'Write attachments
                    For Each row As DataRow In header.attachments.Rows
                        If Not socket.send("--_WT5_" & boundary) Then
                            Return Me.Retry(SHORT_DELAY)
                        End If

                        If Not socket.send("Content-Type: application/unknown; name=""" & row("FullName") & """") Then
                            Return Me.Retry(SHORT_DELAY)
                        End If

                        If Not socket.send("Content-Disposition: attachment; filename=""" & row("FullName") & """") Then
                            Return Me.Retry(SHORT_DELAY)
                        End If

                        If Not socket.send("Content-Transfer-Encoding: base64") Then
                            Return Me.Retry(SHORT_DELAY)
                        End If

                        If Not socket.send("X-Attachment-Id: " & Guid.NewGuid.ToString("N") & vbNewLine) Then
                            Return Me.Retry(SHORT_DELAY)
                        End If

                        If IsBlank(row("OriginalFileSize"), 0) > 0 Then
                            ' InsertLineBreaks wraps the base64 text every 76 characters, keeping
                            ' lines short enough for SMTP.
                            If Not socket.send(Convert.ToBase64String(decompressFile(DirectCast(row("Attachment"), Byte())), Base64FormattingOptions.InsertLineBreaks)) Then
                                Return Me.Retry(SHORT_DELAY)
                            End If
                        Else
                            If Not socket.send(Convert.ToBase64String(DirectCast(row("Attachment"), Byte()), Base64FormattingOptions.InsertLineBreaks)) Then
                                Return Me.Retry(SHORT_DELAY)
                            End If
                        End If
                    Next

                    If Not socket.send("--_WT5_" & boundary & "--") Then
                        Return Me.Retry(SHORT_DELAY)
                    End If
                End If

                'Send end of message
                If Not socket.send(".") Then
                    Return Me.Retry(SHORT_DELAY)
                End If

                If socket.response <> 250 Then
                    Return Me.Retry(SHORT_DELAY)
                End If
                hasValidEmail = False

                ' Walks backwards so that RemoveAt does not shift entries still to be visited.
                ' Replies below 400 are removed as done, 4xx replies stay and trigger a retry, and
                ' 5xx replies stay but are skipped next time by the response < 500 checks.
                For j As Integer = iCount - 1 To 0 Step -1
                    If recipients(j).response < 400 Then
                        'Done processing this recipient: remove it from list
                        recipients.RemoveAt(j)
                        hasSentOut = True
                    ElseIf recipients(j).response < 500 Then
                        'Try again later: Do not remove from list only relevant for the ones with server response after sending one mail
                        hasValidEmail = True
                    End If
                Next

                If hasValidEmail Then
                    Return Me.Retry(SHORT_DELAY)
                End If
            End If
        Catch ex As Exception
            Log.LogError(ex)
            ' After an exception, execution falls through to the status below and send returns
            ' True. Recipients accepted before it got no message, so they are not counted.
            errorMsg = errorMsg & ex.ToString & vbNewLine
            sentCount = 0
        Finally
            If sending Then
                socket.close()
                SMTPRecord.dropConnection(domain)
            End If
        End Try

        ' For example, iCount 3 with two RCPT TO accepted gives sentCount 2 and SentPartial, all
        ' three gives SentToAll, and none accepted with nothing delivered earlier gives Failed.
        If sentCount = 0 AndAlso Not hasSentOut Then
            status = SendStatus.Failed
        ElseIf sentCount = iCount Then
            status = SendStatus.SentToAll
        Else
            status = SendStatus.SentPartial
        End If

        Return True
    End Function

    ''' <summary>
    ''' Records a temporary failure. status becomes Failed plus the retries already used: 4 on the
    ''' first call, then 5, 6 and so on. While retries is under MAX_RETRIES, the next attempt is set
    ''' to now plus time. At the limit, waitUntil is cleared and retries stays at 5, so the last
    ''' status is 9. Always returns False so callers can Return it directly.
    ''' </summary>
    Private Function Retry(ByVal time As Long) As Boolean
        status = CInt(SendStatus.Failed) + Me.retries

        If Me.retries < Email.MAX_RETRIES Then
            Me.waitUntil = Date.Now.Ticks + time
            Me.retries += 1
        Else
            Me.waitUntil = 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gunzips file through a 16,385-byte buffer, since VB array bounds are inclusive. If the data
    ''' is not valid gzip, the error is logged and the input bytes are returned unchanged, so the
    ''' caller still has something to attach.
    ''' </summary>
    Public Shared Function decompressFile(ByVal file As Byte()) As Byte()
        Dim data As Byte()

        Try
            Using result As IO.MemoryStream = New IO.MemoryStream(file.Length)
                Using decompressionStream As IO.MemoryStream = New IO.MemoryStream(file)
                    Using zipstream As GZipStream = New GZipStream(decompressionStream, CompressionMode.Decompress)
                        Dim buffer As Byte() = New Byte(16384) {}
                        Dim len As Integer = zipstream.Read(buffer, 0, buffer.Length)
                        While (len > 0)
                            result.Write(buffer, 0, len)
                            len = zipstream.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                End Using

                data = result.ToArray
            End Using
        Catch ex As Exception
            Log.LogError(ex)

            data = file
        End Try

        Return data
    End Function
#End Region

End Class
