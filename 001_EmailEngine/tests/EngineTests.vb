Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' EmailEngine.exe run as its users run it: stubs/SqlServer holding TeamLicense and the company
''' databases CompanyA and CompanyB (the schema and RunData.sql), the scripted SMTP server as every
''' domain's mail server, then "mono EmailEngine.exe /s 127.0.0.1,PORT" in a folder of its own
''' until exit.txt stops it: first with a procedure left over from a killed engine, then once more
''' for CompanyB through a custom mail server.
''' </summary>
Public Class EngineRuns
    Implements IDisposable

    ''' <summary>
    ''' Found once for the whole test run by walking up from the test output folder. Every stub and
    ''' SQL script path below is built from it with "/" separators.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' One scripted SMTP server serves both engine runs, so SessionsTo finds the messages of the
    ''' direct run and of the custom-server run alike. Its Port goes into each run's ini as
    ''' SMTPPort.
    ''' </summary>
    Public ReadOnly Smtp As New SmtpServer()
    Public ReadOnly Server As String
    ''' <summary>
    ''' Every .txt file of the direct-delivery run joined into one string. Tests only search it,
    ''' because the order of the files is not fixed.
    ''' </summary>
    Public ReadOnly DirectLog As String
    Public ReadOnly CustomLog As String
    ''' <summary>
    ''' The stub SQL Server process. It is killed only in Dispose, so every test of the class reads
    ''' the same databases.
    ''' </summary>
    Private ReadOnly sql As Process

    ''' <summary>
    ''' The tests depend on this order of steps: seed the databases, run direct delivery until only
    ''' the deferred e-mail is left, then add CompanyB's custom-server row and run a second time.
    ''' </summary>
    Public Sub New()
        ' Three scripts carry "-d NAME" to build a database and the fourth has none. Every path is
        ' wrapped in quotes because the scripts are joined into one command line.
        sql = StartSqlServer(Server, "-d TeamLicense """ & Root & "/001_EmailEngine/sql/TeamLicense.sql""",
                             "-d CompanyA """ & Root & "/001_EmailEngine/sql/Company.sql"" """ & Root & "/003_MelroVex/sql/PdfSchema.sql""",
                             "-d CompanyB """ & Root & "/001_EmailEngine/sql/Company.sql"" """ & Root & "/003_MelroVex/sql/PdfSchema.sql""",
                             """" & Root & "/001_EmailEngine/tests/RunData.sql""")
        ' The start test expects the "--Created From" line of this leftover procedure in the log,
        ' and expects the procedure itself to be gone after exit.
        Exec("TeamLicense", "CREATE PROCEDURE dbo.SYS_GetAvailableEmails" & vbCrLf & "--Created From OLDHOST.OFFICE\olduser" & vbCrLf & "AS" & vbCrLf & "SELECT 1")
        ' E-mail 6: 70 unusable addresses with an apostrophe, their error text past the 1000-character cut.
        Exec("CompanyA", "INSERT INTO dbo.tblSYS_Emails (FromEmail, ToEmail, Subject, DateAdded) VALUES ('billing@companya.test', '" & String.Join(";", Enumerable.Repeat("o''neil", 70)) & "', 'Apostrophes', GETDATE())")
        ' E-mail 7: paragraphs indented, centred and bulleted, with lines longer than the hidden RichTextBox is wide.
        Dim longLine As String = String.Join(" ", Enumerable.Repeat("a line longer than the control is wide", 8))
        ' The tests look these rows up by the IDs 6 to 9 named in the comments, so these inserts
        ' must keep this order after the rows of RunData.sql.
        Exec("CompanyA", "INSERT INTO dbo.tblSYS_Emails (FromEmail, ToEmail, Subject, Body, DateAdded) VALUES ('billing@companya.test', 'gil@localhost', 'Formatted', '{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 Intro\par\pard\li720 Indented " & longLine &
             "\par\pard\qc Centred " & longLine & "\par\pard{\*\pn\pnlvlblt\pnf0\pnindent0{\pntxtb *}}\fi-360\li720 Bullet " & longLine & "\par\pard End\par}', GETDATE())")
        ' E-mail 8: invoice 5002 lists a file with no stored bytes, so its message breaks off after RCPT TO.
        ' E-mail 9: invoice 5003's stored PDF is no PDF, so its attachments never load.
        Exec("CompanyA", "INSERT INTO dbo.tblSYS_Emails (FromEmail, ToEmail, Subject, DateAdded) VALUES ('billing@companya.test', 'hal@localhost', 'Broken off', GETDATE()), ('billing@companya.test', 'ida@localhost', 'Unloaded', GETDATE())" & vbCrLf &
             "INSERT INTO dbo.tblAR_Customers_Communication_History (EmailID, InvoiceNumber, DeliveryMethodID) VALUES (8, 5002, 2), (9, 5003, 2)" & vbCrLf &
             "INSERT INTO dbo.tblAR_Invoices_Attachments (InvoiceNumber, FileName, FileExtension, OriginalFileSize, IsInvoice) VALUES (5002, 'empty', 'txt', 0, 0)" & vbCrLf &
             "INSERT INTO dbo.tblAR_Invoices_PDFs (PDF, PageCount, FileSize, UserAdded) VALUES (0x00, 1, 1, 'Test')" & vbCrLf &
             "INSERT INTO dbo.tblAR_Invoices_PDFs_Invoices (InvoiceNumber, PDFID, PageNumber, PageCount) VALUES (5003, 2, 0, 1)" & vbCrLf &
             "INSERT INTO dbo.tblAR_INVOICES (InvoiceNumber, PDFID) VALUES (5003, 2)")
        ' The run stops once CompanyA has one unsent row left and CompanyB has none. That one row
        ' is e-mail 4, held back by its 451. If e-mail 4 were sent as well, the condition could
        ' never hold and the run would last the full minute.
        DirectLog = RunEngine(Server, "SMTPPort=" & Smtp.Port & vbCrLf & "DomainFrom=engine.test",
                              Function() Table("CompanyA", "SELECT ID FROM dbo.tblSYS_Emails WHERE DateSent IS NULL").Rows.Count = 1 AndAlso
                                         Table("CompanyB", "SELECT ID FROM dbo.tblSYS_Emails WHERE DateSent IS NULL").Rows.Count = 0)
        ' Inserted only after the direct run. That run waits for CompanyB to have no unsent rows,
        ' so it would otherwise deliver this row directly.
        Exec("CompanyB", "INSERT INTO dbo.tblSYS_Emails (FromEmail, ToEmail, Subject, Body, DateAdded) VALUES ('billing@companyb.test', 'gus@localhost', 'Through the custom server', '{\rtf1 Custom}', GETDATE())")
        ' "/db" limits this run to CompanyB, written in the same quoted list form as the Databases
        ' setting. The custom server is the scripted one on SMTPPort; the user name, password and
        ' From override are what CustomMailServerSendsThroughSmtpClient checks.
        CustomLog = RunEngine(Server & " /db ""'CompanyB'""", "SMTPPort=" & Smtp.Port & vbCrLf & "CustomMailServer=127.0.0.1" & vbCrLf & "CustomMailUserName=user" & vbCrLf &
                              "CustomMailPassword=secret" & vbCrLf & "FromEmailAddressOverride=engine@companyb.test",
                              Function() Table("CompanyB", "SELECT ID FROM dbo.tblSYS_Emails WHERE DateSent IS NULL").Rows.Count = 0)
    End Sub

    ''' <summary>
    ''' BaseDirectory ends with a separator, which is why it is trimmed: Path.GetDirectoryName of
    ''' "a/b/" returns "a/b", so the loop would test the same folder again.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs/SqlServer"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>Starts stubs/SqlServer on a free port with the given database scripts.</summary>
    Public Shared Function StartSqlServer(ByRef server As String, ByVal ParamArray scripts As String()) As Process
        ' Binding port 0 lets the system pick a free port. The listener is stopped right away so
        ' the stub can take that port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' The scripts are appended without quoting, so callers quote their own paths.
        ' UseShellExecute must be False for RedirectStandardOutput to work.
        Dim p As Process = Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll"" --port {1} {2}", Root, port, String.Join(" ", scripts))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reads lines until the stub prints one containing "listening". A Nothing line means its
        ' output closed first, and the start fails with an exception.
        Dim line As String = p.StandardOutput.ReadLine()
        Do Until line Is Nothing OrElse line.Contains("listening")
            line = p.StandardOutput.ReadLine()
        Loop
        If line Is Nothing Then Throw New Exception("stubs/SqlServer did not start.")
        ' Draining the rest of stdout on a background thread keeps the stub from blocking on a
        ' full pipe, without keeping the test process alive.
        Call New Thread(Sub() p.StandardOutput.ReadToEnd()) With {.IsBackground = True}.Start()
        ' Written back through ByRef, which is how callers learn the server text.
        server = "127.0.0.1," & port
        Return p
    End Function

    ''' <summary>
    ''' Copies the engine beside its ini (the given lines first), runs it under mono until done()
    ''' holds or a minute passes, stops it with exit.txt and returns its logs (main and senders').
    ''' </summary>
    Public Shared Function RunEngine(ByVal args As String, ByVal ini As String, ByVal done As Func(Of Boolean)) As String
        Dim dir As String = CopyEngine(ini)
        Dim psi As New ProcessStartInfo("mono", "EmailEngine.exe /s " & args) With {.UseShellExecute = False, .WorkingDirectory = dir}
        ' MONO_IOMAP=all lets mono resolve file paths regardless of letter case and backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Polls every half second. The loop ends early when the engine exits by itself, as on
            ' a server without TeamLicense, or as soon as done() holds.
            Dim until As Date = Date.Now.AddMinutes(1)
            Do Until p.HasExited OrElse Date.Now > until OrElse done()
                Thread.Sleep(500)
            Loop
            ' exit.txt is the engine's signal to stop. An engine still running 40 seconds later is
            ' killed.
            File.WriteAllText(Path.Combine(dir, "exit.txt"), "")
            If Not p.WaitForExit(40000) Then p.Kill()
        End Using
        ' Joins every .txt in the folder: the main log, the senders' logs and the empty exit.txt.
        Dim logs As String = String.Concat(Directory.GetFiles(dir, "*.txt").Select(Function(f) File.ReadAllText(f)))
        Directory.Delete(dir, True)
        Return logs
    End Function

    ''' <summary>A folder of its own holding the engine and its ini, the given lines first.</summary>
    Public Shared Function CopyEngine(ByVal ini As String) As String
        ' A new GUID-named folder per run keeps runs from sharing an ini, logs or exit.txt.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Only .dll, .exe and .config files are copied from the test output folder, which holds
        ' the engine and its dependencies.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If f.EndsWith(".dll") OrElse f.EndsWith(".exe") OrElse f.EndsWith(".config") Then File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        ' The caller's lines, then ServerTimer=1000 and DelayAfterSending=0, are written ahead of
        ' every line of the shipped EmailEngine.ini.
        File.WriteAllText(Path.Combine(dir, "EmailEngine.ini"), ini & vbCrLf & "ServerTimer=1000" & vbCrLf & "DelayAfterSending=0" & vbCrLf & File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EmailEngine.ini")))
        Return dir
    End Function

    Public Sub Exec(ByVal db As String, ByVal text As String)
        Using dm As New DatabaseManager(Server, db)
            ' Each brace is doubled, the String.Format escape, so the braces of inserted RTF
            ' bodies are not taken as placeholders.
            dm.ExecuteNonQueryParams(text.Replace("{", "{{").Replace("}", "}}"))
        End Using
    End Sub

    Public Function Table(ByVal db As String, ByVal text As String) As DataTable
        ' Each call opens its own connection and fills a new table, so every read sees the
        ' database as it is at that moment.
        Dim dt As New DataTable
        Using dm As New DatabaseManager(Server, db)
            dm.ExecuteFill(dt, text)
        End Using
        Return dt
    End Function

    ''' <summary>The row's SendStatus, or -1 where it is still unsent.</summary>
    Public Function Status(ByVal db As String, ByVal id As Integer) As Integer
        ' Rows(0) throws when no row has that ID. The ID is written straight into the SQL text.
        Dim row As DataRow = Table(db, "SELECT SendStatus, DateSent FROM dbo.tblSYS_Emails WHERE ID = " & id).Rows(0)
        ' E-mail 4 shows the rule: its SendStatus is 1 but its DateSent is NULL, so this returns
        ' -1.
        Return If(IsDBNull(row("DateSent")), -1, CInt(row("SendStatus")))
    End Function

    Public Function SessionsTo(ByVal subject As String) As List(Of SmtpServer.Session)
        ' The lock and ToList hand the test its own copy of the matching sessions. The subject is
        ' matched together with its CRLF, so "Invoice 5001" cannot match a longer subject, and
        ' sessions that never got Data never match.
        SyncLock Smtp.Sessions
            Return Smtp.Sessions.Where(Function(s) s.Data IsNot Nothing AndAlso s.Data.Contains("Subject: " & subject & vbCrLf)).ToList()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The SMTP server goes first; then the stub is killed and awaited, so no process outlives
        ' the tests of the class.
        Smtp.Dispose()
        sql.Kill()
        sql.WaitForExit()
    End Sub
End Class

''' <summary>One test per job of the engine, read from the runs of EngineRuns.</summary>
Public Class EngineTests
    Implements IClassFixture(Of EngineRuns)
    ''' <summary>
    ''' xUnit builds one EngineRuns for all tests of this class and disposes it after the last one,
    ''' so every test here reads the same two runs.
    ''' </summary>
    Private ReadOnly runs As EngineRuns

    Public Sub New(ByVal nRuns As EngineRuns)
        runs = nRuns
    End Sub

    <Fact>
    Public Sub StartLogsSettingsReplacesALeftoverProcedureAndExitTxtDropsIt()
        Assert.Contains("Started WinTeam E-mail Engine v5.6.006", runs.DirectLog)
        Assert.Contains("Server: " & runs.Server, runs.DirectLog)
        ' The warning comes from the leftover procedure that the fixture created.
        Assert.Contains("Warning: Specified server may already have an instance of E-mail Engine running", runs.DirectLog)
        Assert.Contains("--Created From OLDHOST.OFFICE\olduser", runs.DirectLog)
        Assert.Contains("Checking " & runs.Server & ". Found 10 E-mail(s).", runs.DirectLog)
        Assert.Contains("Exiting service.", runs.DirectLog)
        ' The procedure is gone once exit.txt has stopped the engine.
        Assert.Equal(0, runs.Table("TeamLicense", "SELECT Name FROM sysobjects WHERE Type = 'P' AND Name = 'SYS_GetAvailableEmails'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ServerWithoutTeamLicenseLogsItsErrorAndStops()
        Dim server As String = Nothing
        ' No scripts are given, so this server holds no databases at all.
        Dim p As Process = EngineRuns.StartSqlServer(server)
        Try
            ' done() never holds, so the run ends only when the engine exits on its own after the
            ' error, or when the minute is up.
            Dim log As String = EngineRuns.RunEngine(server, "", Function() False)
            Assert.Contains("Error: Specified server does not contain a TeamLicense database.", log)
            ' No "Checking" line shows the engine stopped before it looked for e-mails.
            Assert.DoesNotContain("Checking", log)
            ' A server that never answers ends with that error, not with a missing TeamLicense.
            Dim silent As New TcpListener(IPAddress.Loopback, 0)
            ' The listener lets connections queue in its backlog but never reads or answers, so
            ' the engine's SQL login never completes.
            silent.Start()
            log = EngineRuns.RunEngine("127.0.0.1," & CType(silent.LocalEndpoint, IPEndPoint).Port, "", Function() False)
            silent.Stop()
            Assert.Contains("Could not connect to SQL Server (127.0.0.1,", log)
        Finally
            p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AsAServiceUnderMonoServiceOnStartRunsTheEngineAndOnStopEndsIt()
        Dim server As String = Nothing
        Dim sql As Process = EngineRuns.StartSqlServer(server, "-d TeamLicense """ & EngineRuns.Root & "/001_EmailEngine/sql/TeamLicense.sql""")
        ' ServerName in the ini takes the place of the /s argument, which a service does not get.
        Dim dir As String = EngineRuns.CopyEngine("ServerName=" & server)
        Dim log As String = Path.Combine(dir, server & ".txt")
        Dim lock As String = Path.Combine(dir, "engine.lock")
        Try
            ' An old numbered log lies beside it and must be gone once the service has started.
            File.WriteAllText(Path.Combine(dir, server & "-9.txt"), "an old log")
            Dim psi As New ProcessStartInfo("mono-service", "-l:" & lock & " -d:" & dir & " EmailEngine.exe") With {.UseShellExecute = False}
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            ' mono-service returns after starting the service in the background, so the log is
            ' polled for up to 40 seconds instead.
            Process.Start(psi).WaitForExit()
            Dim until As Date = Date.Now.AddSeconds(40)
            Do Until (File.Exists(log) AndAlso File.ReadAllText(log).Contains("Checking " & server)) OrElse Date.Now > until
                Thread.Sleep(300)
            Loop
            Assert.False(File.Exists(Path.Combine(dir, server & "-9.txt")))
            ' The lock file holds the service's process id. SIGTERM makes mono-service run the
            ' service's stop.
            Process.Start("kill", "-TERM " & File.ReadAllText(lock).Trim()).WaitForExit()
            ' The lock file vanishing marks the end of the service; up to 30 more seconds are
            ' allowed for it.
            Do While File.Exists(lock) AndAlso Date.Now < until.AddSeconds(30)
                Thread.Sleep(300)
            Loop
            Assert.Contains("Exiting service.", File.ReadAllText(log))
        Finally
            sql.Kill()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DirectDeliverySendsEachDomainInOneSessionAndWritesTheStatus()
        Assert.Equal({"ann@localhost,bob@localhost", "carl@127.0.0.1"}, runs.SessionsTo("Invoice 5001").Select(Function(s) String.Join(",", s.Recipients)).OrderBy(Function(s) s))
        ' SendStatus: 2 SentPartial, 3 SentToAll, 4 Failed.
        Assert.Equal(3, runs.Status("CompanyA", 1))
        Assert.Equal(2, runs.Status("CompanyA", 2))
        ' The one refused recipient, answered with 550, is why e-mail 2 is SentPartial.
        Assert.Contains("E-mail (refused@localhost) could not be sent. (Error 550)", runs.DirectLog)
        Assert.Equal("eve@localhost,fay@localhost", String.Join(",", runs.SessionsTo("Statement").Single().Recipients))
        Assert.Equal(3, runs.Status("CompanyB", 1))
        Assert.Equal(3, runs.Status("CompanyA", 7))
        ' A message broken off after its recipients were accepted is no send.
        Assert.Equal(4, runs.Status("CompanyA", 8))
        ' The text of the centred paragraph reaches the message body.
        Assert.Contains("Centred a line longer", runs.SessionsTo("Formatted").Single().Data)
        ' A 451 keeps the e-mail queued for its retries: InProgress and unsent.
        Assert.Equal(-1, runs.Status("CompanyA", 4))
        ' SendStatus is read directly here, because Status would return -1 for this unsent row.
        Assert.Equal(1, CInt(runs.Table("CompanyA", "SELECT SendStatus FROM dbo.tblSYS_Emails WHERE ID = 4").Rows(0)(0)))
        ' The first Invoice 5001 session carries both a plain-text and an HTML part.
        Dim data As String = runs.SessionsTo("Invoice 5001")(0).Data
        Assert.Contains("Content-Type: text/plain", data)
        Assert.Contains("Dear customer,", data)
        Assert.Contains("Content-Type: text/html", data)
    End Sub

    <Fact>
    Public Sub AttachmentsCarryStoredFilesUnpackedAndTheInvoicePdf()
        Dim data As String = runs.SessionsTo("Invoice 5001")(0).Data
        Dim part = Function(name As String) As Byte()
                       ' A part's body starts after the first blank line following its filename=
                       ' header and ends at the next boundary, which begins with "--_WT5_".
                       ' Convert.FromBase64String skips the CRLFs that wrap the base64 lines.
                       Dim start As Integer = data.IndexOf(vbCrLf & vbCrLf, data.IndexOf("filename=""" & name & """")) + 4
                       Return Convert.FromBase64String(data.Substring(start, data.IndexOf("--_WT5_", start) - start))
                   End Function
        Assert.Equal("Thank you for your business.", Encoding.ASCII.GetString(part("notes.txt")))
        ' report.csv is stored packed; its first bytes here show that it went out unpacked.
        Assert.StartsWith("Month,Hours", Encoding.ASCII.GetString(part("report.csv")))
        Assert.StartsWith("%PDF", Encoding.ASCII.GetString(part("5001.pdf")))
        ' Attachments that fail to load on every try fail the e-mail instead of going without them.
        Assert.Equal(4, runs.Status("CompanyA", 9))
        ' No session carried a message with this subject, so nothing was sent for it.
        Assert.Empty(runs.SessionsTo("Unloaded"))
    End Sub

    <Fact>
    Public Sub RowsWithoutUsableToAreMarkedFailedWithTheirMessage()
        Assert.Equal(4, runs.Status("CompanyA", 3))
        Assert.Equal("E-mail does not have either To E-mail addr. or From E-mail addr. specified.", runs.Table("CompanyA", "SELECT ErrorMessage FROM dbo.tblSYS_Emails WHERE ID = 3").Rows(0)(0))
        Assert.Contains("Bad entry in the E-mail table.", runs.DirectLog)
        Assert.Equal(4, runs.Status("CompanyA", 5))
        ' AppendLine in addRecipients ends each error line with Environment.NewLine.
        Assert.Equal("Invalid E-mail address (not-an-address)." & Environment.NewLine, runs.Table("CompanyA", "SELECT ErrorMessage FROM dbo.tblSYS_Emails WHERE ID = 5").Rows(0)(0))
        ' The error text is escaped once, and cut to the 1000 characters the column holds.
        Assert.Equal(4, runs.Status("CompanyA", 6))
        Dim message As String = runs.Table("CompanyA", "SELECT ErrorMessage FROM dbo.tblSYS_Emails WHERE ID = 6").Rows(0)(0)
        ' Seventy errors of over 30 characters each come to more than 2000 characters, so the
        ' stored text is exactly the 1000 that fit.
        Assert.Equal(1000, message.Length)
        ' The apostrophe appears once, which shows the text was escaped only once.
        Assert.StartsWith("Invalid E-mail address (o'neil)." & Environment.NewLine & "Invalid", message)
    End Sub

    <Fact>
    Public Sub CustomMailServerSendsThroughSmtpClient()
        Assert.Equal(3, runs.Status("CompanyB", 2))
        Dim s As SmtpServer.Session = runs.SessionsTo("Through the custom server").Single()
        ' The AUTH PLAIN argument is the base64 of a NUL, the user name, a NUL and the password.
        Assert.Equal("AUTH PLAIN " & Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & "user" & vbNullChar & "secret")), s.Auth)
        Assert.Contains("From: engine@companyb.test", s.Data)
        ' The From override replaces the sender, and the original sender moves to Reply-To.
        Assert.Contains("Reply-To: billing@companyb.test", s.Data)
        Assert.Contains("Sending all E-mail to: 127.0.0.1", runs.CustomLog)
    End Sub

    <Fact>
    Public Sub HeaderMergesTheStatusesOfItsDomainsIntoTheFirstRow()
        ' A bare row with no To, used only for its ID.
        runs.Exec("CompanyB", "INSERT INTO dbo.tblSYS_Emails (FromEmail, Subject, DateAdded) VALUES ('a@b.test', 'Merged', GETDATE())")
        ' MAX(ID) picks the row just inserted.
        Dim id As Integer = runs.Table("CompanyB", "SELECT MAX(ID) FROM dbo.tblSYS_Emails").Rows(0)(0)
        Dim merged = Function(statuses As Integer()) As Integer
                         ' Each status becomes one Email on that same row, with error text e0, e1,
                         ' ... by its position.
                         Dim mails As List(Of Email) = statuses.Select(Function(s, i) New Email("CompanyB", id, "", "", "", "", "", "", "", 900) With {.status = s, .errorMsg = "e" & i}).ToList()
                         Using srv As New DatabaseManager(runs.Server, "master")
                             ' The connection is made to master; the row is found through the
                             ' database name and ID held by each Email.
                             Assert.True(New EmailHeader(mails).updateStatus(srv))
                         End Using
                         Return runs.Status("CompanyB", id)
                     End Function
        ' The first e-mail's status stands unless sent and unsent ones mix: SentPartial.
        Assert.Equal(3, merged({3, 3}))
        ' 3 and 4 mix sent with unsent, so the result is SentPartial.
        Assert.Equal(2, merged({3, 4}))
        ' The first status, 6, is unsent, but a sent one follows, so the mix still gives 2.
        Assert.Equal(2, merged({6, 3}))
        Assert.Equal(2, merged({3, 2}))
        ' None of 6, 4 and 9 is a sent status, so the first, 6, stands.
        Assert.Equal(6, merged({6, 4, 9}))
        ' Only the last call's texts remain, as e0, e2, e1, each followed by a newline; the test
        ' fixes this order, which is not the order of the list.
        Assert.Equal(String.Join(Environment.NewLine, "e0", "e2", "e1", ""), runs.Table("CompanyB", "SELECT ErrorMessage FROM dbo.tblSYS_Emails WHERE ID = " & id).Rows(0)(0))
    End Sub
End Class
