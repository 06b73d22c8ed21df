Imports System.Reflection
Imports System.Text

''' <summary>
''' The rules the engine's jobs rest on: settings, recipient parsing, quoted-printable bodies,
''' the row-picking generator and the send retries.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub IniValuesTakeTheirDefaultsWhenMissingBlankOrBad()
        ' The line ends are a separate CR and LF, a lone LF and a CRLF. The values include spaces,
        ' a key in other letter case, a non-number and a blank.
        Dim ini As String = "ServerTimer= 5000 " & vbCr & vbLf & "logtofile=False" & vbLf & "SMTPPort=abc" & vbCrLf & "DomainFrom=" & vbCrLf & "Databases='A','B'"
        ' The spaces around 5000 are trimmed.
        Assert.Equal(5000, EmailEngine.GetINIValue(ini, "ServerTimer", "int", 1))
        ' The key is matched regardless of letter case.
        Assert.Equal(False, EmailEngine.GetINIValue(ini, "LogToFile", "boolean", True))
        ' "abc" is no integer, so the default 25 comes back.
        Assert.Equal(25, EmailEngine.GetINIValue(ini, "SMTPPort", "int", 25))
        ' A blank value counts as missing.
        Assert.Equal("x", EmailEngine.GetINIValue(ini, "DomainFrom", "string", "x"))
        Assert.Equal(2, EmailEngine.GetINIValue(ini, "SendThreads", "int", 2))
        ' The quotes stay as written.
        Assert.Equal("'A','B'", EmailEngine.GetINIValue(ini, "Databases", "string", ""))
    End Sub

    <Fact>
    Public Sub RecipientsAreSplitCheckedAndWrittenToTheHeader()
        Dim list As New List(Of Recipient)
        Dim header As New StringBuilder
        Dim errors As String = Recipient.addRecipients(list, "a@Mail.com; Bo <b@mail.com>,,bad, c@@x.com", header, True)
        Assert.Equal({"a@Mail.com", "b@mail.com"}, list.Select(Function(r) r.email))
        ' Domains are lower-cased, while the addresses keep their case.
        Assert.Equal({"mail.com", "mail.com"}, list.Select(Function(r) r.domain))
        Assert.Equal("<a@Mail.com>, <b@mail.com>", header.ToString())
        Assert.Contains("(bad)", errors)
        Assert.Contains("(c@@x.com)", errors)
        ' With check off, "bad" is added unchecked and no error text comes back, so the list grows
        ' to three.
        Assert.Equal("", Recipient.addRecipients(list, "bad", Nothing, False))
        Assert.Equal(3, list.Count)
    End Sub

    <Fact>
    Public Sub QuotedPrintableEscapesBreaksAndDropsBlankLines()
        ' "=" and the tab before the line end become =3D and =09, the blank line is dropped, and
        ' the "." that starts the last line becomes =2E.
        Assert.Equal("a=3Db=09" & vbCrLf & "=2Ec" & vbCrLf, QuotedPrintable.Encode(("a=b" & vbTab & vbCrLf & vbCrLf & ".c").ToCharArray()))
        Dim lines As String() = QuotedPrintable.Encode(New String("x"c, 80).ToCharArray()).Split({vbCrLf}, StringSplitOptions.None)
        ' 80 characters break after 75 with a soft "=", then 5 follow; the final CRLF leaves an
        ' empty last piece.
        Assert.Equal({New String("x"c, 75) & "=", "xxxxx", ""}, lines)
        Dim rtf As String = "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 Hello \b World\b0\par}"
        Assert.Equal("Hello World", QuotedPrintable.ConvertToText(rtf).Trim())
        Dim html As String = QuotedPrintable.ConvertToHTML(rtf)
        Assert.Contains("Hello", html)
        Assert.Contains("<b>World", html)
        ' A quote after an address stays inside the link; characters outside the code page become references.
        html = QuotedPrintable.ConvertToHTML("{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 see http://x.test/a""b \u915?\par}")
        Assert.Contains("href=""http://x.test/a&quot;b"">", html)
        Assert.Contains("&#915;", html)
    End Sub

    <Fact>
    Public Sub RandRepeatsPerSeedAndStaysPositive()
        ' Rand is not public, so it is found by name and built with its non-public constructor;
        ' setSeed and nextInt are called late-bound through Object.
        Dim t As Type = GetType(Email).Assembly.GetType("EmailEngine.Rand")
        Dim draw = Function(seed As Integer)
                       Dim r As Object = Activator.CreateInstance(t, True)
                       r.setSeed(seed)
                       Return Enumerable.Range(0, 50).Select(Function(i) CInt(r.nextInt())).ToArray()
                   End Function
        Assert.Equal(draw(42), draw(42))
        Assert.NotEqual(draw(42), draw(43))
        ' A negative seed still yields only non-negative numbers.
        Assert.All(draw(-7), Sub(v) Assert.True(v >= 0))
        ' Seeded from Date.Now.Ticks, which only fits an Integer unchecked.
        Activator.CreateInstance(t, True).nextInt()
    End Sub

    <Fact>
    Public Sub CustomSendWithABadAddressFailsAlsoWithLoggingOff()
        Dim mail As New Email("DB", 1, "a@b.test", "not an address", "", "", "s", "{\rtf1 hi}", "")
        ' Log.Logging is shared with every other test, so Finally turns it back on.
        Log.Logging = False
        Try
            mail.sendCustom()
        Finally
            Log.Logging = True
        End Try
        Assert.Equal(Email.SendStatus.Failed, mail.status)
    End Sub

    <Fact>
    Public Sub SendRetriesUntilTheyRunOutThenKeepsTheLastCode()
        Using smtp As New SmtpServer()
            ' SMTP_PORT is shared and stays set to this port after the test; it points every
            ' connect at the scripted server.
            SMTPRecord.SMTP_PORT = smtp.Port
            Dim mail As New Email("DB", 1, "busy@localhost", "me@localhost", "", "", "s", "{\rtf1 hi}", "")
            mail.recipients = New List(Of Recipient)
            Recipient.addRecipients(mail.recipients, mail.toEmail, Nothing, True)
            ' MAX_RETRIES + 1 sends are made. Each one fails, the status climbs by one from Failed
            ' per try, and waitUntil is set only while retries remain.
            For i As Integer = 0 To Email.MAX_RETRIES
                Assert.False(mail.send())
                Assert.Equal(Email.SendStatus.Failed + i, mail.status)
                Assert.Equal(i < Email.MAX_RETRIES, mail.waitUntil > 0)
            Next

            ' A 421 greeting waits SHORT_DELAY, no server at all LONG_DELAY, a 550 is no retry.
            smtp.Greeting = "421 busy"
            ' Resetting retries lets the next send schedule a wait again.
            mail.retries = 0
            Dim start As Long = Date.Now.Ticks
            Assert.False(mail.send())
            ' Both delays are measured from start, taken before either send, with one minute of
            ' slack.
            Assert.InRange(mail.waitUntil - start, Email.SHORT_DELAY, Email.SHORT_DELAY + TimeSpan.TicksPerMinute)
            ' With the server gone, connecting fails outright.
            smtp.Dispose()
            Assert.False(mail.send())
            Assert.InRange(mail.waitUntil - start, Email.LONG_DELAY, Email.LONG_DELAY + TimeSpan.TicksPerMinute)
        End Using
    End Sub
End Class
