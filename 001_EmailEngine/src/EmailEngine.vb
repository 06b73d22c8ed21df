' Runs an e-mail sending engine, either as a Windows service or as a plain process, that polls SQL
' Server databases for unsent e-mails and delivers them. Startup reads settings from an INI file
' beside the executable, checks the server, and installs a stored procedure that gathers pending
' rows from every listed database. One timer thread calls that procedure on a fixed interval,
' marks each e-mail in progress, and pushes it onto a shared queue. A pool of sender threads
' drains the queue, sends each message and writes its status back. Shutdown sets a shared stop
' flag, empties the queue, waits briefly for the threads to go idle and then drops the stored
' procedure.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading

Public Class EmailEngine
    Public Shared VersionNumber As String = "5.6.006"

    Public Shared ServerName As String = ""
    Public Shared DomainFrom As String
    Public Shared CustomMailServer As String
    Public Shared CustomMailUserName As String
    Public Shared CustomMailPassword As String
    Public Shared FromAddress As String
    ''' <summary>
    ''' Milliseconds between database polls; startup resets any value under 1000 to 30000.
    ''' </summary>
    Private Shared ServerTimer As Integer
    ''' <summary>
    ''' Milliseconds a sender thread pauses after a successful status update; only values above 100
    ''' cause a pause.
    ''' </summary>
    Private Shared DelayAfter As Integer
    ''' <summary>
    ''' Milliseconds each sender thread sleeps between passes over the queue.
    ''' </summary>
    Private Shared SendWait As Integer = 1000
    Private Shared SendThreads As Integer
    Private Shared timer As Thread
    ''' <summary>
    ''' Sender thread slots, filled by index during startup; shutdown skips null slots when checking
    ''' whether threads are still alive.
    ''' </summary>
    Private Shared sender() As Thread
    ''' <summary>
    ''' Work queue shared by the timer thread, which enqueues, and the sender threads, which dequeue
    ''' and requeue; every change is made under SyncLock on this object.
    ''' </summary>
    Private Shared emailList As New Queue(Of Email)
    ''' <summary>
    ''' Maps an e-mail's parent ID to its EmailHeader, which groups the per-domain copies of one
    ''' database row and holds their shared attachments.
    ''' </summary>
    Private Shared emailHeaderList As New Hashtable
    ''' <summary>
    ''' Set once at shutdown and read by the timer and sender loops so that each exits after its
    ''' current pass.
    ''' </summary>
    Private Shared stopSending As Boolean = False

    'Databases to look for emails in.
    Private Shared Databases As String = ""
    ''' <summary>
    ''' True only while the timer thread sleeps between polls, so shutdown can treat a sleeping
    ''' timer as idle instead of waiting for it.
    ''' </summary>
    Private Shared TimerSleeping As Boolean = False

#Region "Main"

    'Entry point for the program.
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main(ByVal args() As String)
        ' With no arguments the executable runs under the service control manager; /i and /u
        ' install or uninstall it, and install errors are discarded.
        If args.Length > 0 Then
            If (args(0) = "/i") OrElse (args(0) = "-i") Then   'Install service.
                Try
                    System.Configuration.Install.ManagedInstallerClass.InstallHelper(New String() {System.Reflection.Assembly.GetExecutingAssembly.Location})
                Catch
                End Try
            ElseIf (args(0) = "/u") OrElse (args(0) = "-u") Then   'Uninstall service.
                Try
                    System.Configuration.Install.ManagedInstallerClass.InstallHelper(New String() {"/u", System.Reflection.Assembly.GetExecutingAssembly.Location})
                Catch
                End Try
            Else
                ' Any other arguments run the engine as an ordinary process, where /s sets the SQL
                ' Server and /db sets the database filter; a switch given as the last argument,
                ' with no value after it, is ignored.
                For i As Integer = 0 To args.Length - 1 Step 1
                    If (args(i) = "/s" OrElse args(i) = "-s") AndAlso i + 1 < args.Length Then
                        ServerName = args(i + 1)
                    ElseIf (args(i) = "-db" OrElse args(i) = "/db") AndAlso i + 1 < args.Length Then
                        Databases = args(i + 1)
                    End If
                Next

                ' Application.Run keeps the process alive with a message loop until
                ' Application.Exit is called when the exit file is found.
                If InitializeEmailEngine() Then
                    System.Windows.Forms.Application.Run()
                End If
            End If
        Else
            Dim ServicesToRun() As ServiceBase
            ServicesToRun = New ServiceBase() {New EmailEngine}
            ServiceBase.Run(ServicesToRun)
        End If
    End Sub

#End Region

#Region "Service Functions"

    ''' <summary>
    ''' Stops the service at once when initialization reports failure, so it does not stay running
    ''' with no threads.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            If Not InitializeEmailEngine() Then
                MyBase.Stop()
            End If
        Catch ex As Exception
            Log.LogError(ex, False)
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        StopSendingEmails()
    End Sub

    Protected Overrides Sub OnShutdown()
        StopSendingEmails()
        MyBase.OnShutdown()
    End Sub

    ''' <summary>
    ''' Pass chkTimer as False when calling from the timer thread itself, because that thread is
    ''' neither sleeping nor finished and the wait would otherwise run its full 20 seconds.
    ''' </summary>
    Private Shared Sub StopSendingEmails(Optional ByVal chkTimer As Boolean = True)
        Try
            'Stop trying to send out new emails.
            stopSending = True
            If Not IsBlank(ServerName) Then
                Log.LogError("Exiting service.", False)
            End If

            'Empty the array of the queue.
            SyncLock emailList
                ' Clearing the queue means senders find no more work and finish their current
                ' message, which lets the wait below end early.
                emailList.Clear()
            End SyncLock

            'Wait 20 seconds before deciding the thread(s) are stuck.
            Dim failed As Boolean = True
            ' Each pass sleeps 500 ms, so 40 passes give the 20-second limit; the loop ends on the
            ' first pass where no sender is alive and the timer is dead or asleep.
            For i As Integer = 0 To 40 - 1
                failed = False

                If Not sender Is Nothing Then
                    For j As Integer = 0 To sender.Length - 1 Step 1
                        If Not sender(j) Is Nothing AndAlso sender(j).IsAlive Then
                            failed = True
                        End If
                    Next
                End If

                If chkTimer AndAlso timer.IsAlive AndAlso Not TimerSleeping Then
                    failed = True
                End If

                Thread.Sleep(500)
                If Not failed Then
                    Exit For
                End If
            Next

            'Get rid of the stored procedure.
            Using srv As New DatabaseManager(ServerName, "TeamLicense")
                ' Dropping the procedure lets the next start run without the warning about another
                ' instance or an unclean shutdown.
                If srv.ExecuteScalar("SELECT Count(*) FROM sysobjects WHERE TYPE = 'P' AND Name = 'SYS_GetAvailableEmails'") > 0 Then
                    srv.ExecuteNonQuery("DROP PROCEDURE dbo.SYS_GetAvailableEmails")
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after settings are loaded, the server is verified, the stored procedure is
    ''' created and the threads are started; every failure is logged and returns False.
    ''' </summary>
    Private Shared Function InitializeEmailEngine() As Boolean
        Try
            'Read in arguments from the ini file.
            Dim iniText As String = GetINIText()
            ' Each setting falls back to its default when missing or unparsable, then out-of-range
            ' values are reset to a fixed value, for example MaxConnections=12 becomes 2.
            ServerTimer = GetINIValue(iniText, "ServerTimer", "int", 30000)
            If ServerTimer < 1000 Then
                ServerTimer = 30000
            End If
            SMTPSocket.TIMEOUT = GetINIValue(iniText, "ConnectTimeout", "int", 30000)
            If SMTPSocket.TIMEOUT < 1000 Then
                SMTPSocket.TIMEOUT = 20000
            End If
            DelayAfter = GetINIValue(iniText, "DelayAfterSending", "int", 1000)
            If DelayAfter < 0 Then
                DelayAfter = 1000
            End If
            SMTPRecord.MAX_CONNECTIONS = GetINIValue(iniText, "MaxConnections", "int", 2)
            If SMTPRecord.MAX_CONNECTIONS < 1 OrElse SMTPRecord.MAX_CONNECTIONS > 8 Then
                SMTPRecord.MAX_CONNECTIONS = 2
            End If
            SendThreads = GetINIValue(iniText, "SendThreads", "int", 2)
            If SendThreads < 1 OrElse SendThreads > 20 Then
                SendThreads = 2
            End If
            SMTPRecord.MAX_RETRIES = GetINIValue(iniText, "ConnectRetries", "int", 1)
            If SMTPRecord.MAX_RETRIES < 0 Then
                SMTPRecord.MAX_RETRIES = 1
            End If
            SMTPRecord.SMTP_PORT = GetINIValue(iniText, "SMTPPort", "int", 25)
            If SMTPRecord.SMTP_PORT < 0 Then
                SMTPRecord.SMTP_PORT = 25
            End If
            ' A server given with /s on the command line takes precedence over the INI value.
            If IsBlank(ServerName) Then
                ServerName = GetINIValue(iniText, "ServerName", "string", "")
                If IsBlank(ServerName) Then
                    Log.LogError("Error: No SQL Server is specified.", False)
                    Return False
                End If
            End If

            Log.InitializeLog()

            CustomMailServer = GetINIValue(iniText, "CustomMailServer", "string", "")
            CustomMailUserName = GetINIValue(iniText, "CustomMailUserName", "string", "")
            CustomMailPassword = GetINIValue(iniText, "CustomMailPassword", "string", "")
            DomainFrom = GetINIValue(iniText, "DomainFrom", "string", "")
            ' A warning rather than an error, since a custom relay server can be used without a
            ' from domain.
            If IsBlank(CustomMailServer) AndAlso IsBlank(DomainFrom) Then
                Log.LogError("Warning: No from domain specified.", False)
            End If
            ' When a custom mail server is set, every message goes through one shared SmtpClient
            ' instead of being delivered to each recipient's domain.
            If Not IsBlank(CustomMailServer) Then
                ServicePointManager.ServerCertificateValidationCallback = AddressOf CertificateCallback
                Email.sender = New SmtpClient(CustomMailServer, SMTPRecord.SMTP_PORT)
                ' useSSL is -1 when the SSL key is missing or empty, otherwise 1 or 0 from its
                ' Boolean value; a value that does not parse counts as 0.
                Dim useSSL As Integer = IIf(IsBlank(GetINIValue(iniText, "SSL", "string", "")), -1, 0)
                If useSSL = 0 Then
                    useSSL = IIf(GetINIValue(iniText, "SSL", "boolean", False), 1, 0)
                End If
                ' Example: with no SSL key, port 587 or 465 enables SSL and port 25 does not;
                ' SSL=True enables it on any port and SSL=False disables it on every port.
                Email.sender.EnableSsl = (useSSL = -1 AndAlso (SMTPRecord.SMTP_PORT = 587 OrElse SMTPRecord.SMTP_PORT = 465)) OrElse useSSL = 1
                Email.sender.DeliveryMethod = SmtpDeliveryMethod.Network
                Email.sender.UseDefaultCredentials = False
                If Not IsBlank(CustomMailUserName) Then Email.sender.Credentials = New System.Net.NetworkCredential(CustomMailUserName, CustomMailPassword)
                Email.sender.Timeout = SMTPSocket.TIMEOUT
                ' One connection per sender thread.
                ' Mono's SmtpClient has no ServicePoint (NotImplementedException) and connects per Send.
                Try
                    ' The connection limit matches the sender thread count, so each thread can
                    ' hold its own connection to the relay.
                    Email.sender.ServicePoint.ConnectionLimit = SendThreads
                    Email.sender.ServicePoint.MaxIdleTime = 10000
                Catch ex As NotImplementedException
                End Try
            End If
            Log.Logging = GetINIValue(iniText, "LogToFile", "boolean", True)
            SMTPRecord.LOG_VERBOSE = GetINIValue(iniText, "LogVerbose", "boolean", False)
            FromAddress = GetINIValue(iniText, "FromEmailAddressOverride", "string", "")

            'Print out initial listing of settings.
            Log.LogError("--------------------------------------------------", False)
            Log.LogError("Started WinTeam E-mail Engine v" & VersionNumber, False)
            Log.LogError("--------------------------------------------------", False)
            Log.LogError(String.Format("Server: {0}", ServerName), False)
            Log.LogError(String.Format("      Check for E-mails timer: {0:0.00} sec", ServerTimer / 1000), False)
            Log.LogError(String.Format("Threads sending E-mails: {0}", SendThreads), False)
            If IsBlank(CustomMailServer) Then
                Log.LogError(String.Format("Max connections per domain: {0}", SMTPRecord.MAX_CONNECTIONS), False)
                Log.LogError(String.Format("Max retires per domain: {0}", SMTPRecord.MAX_RETRIES), False)
                Log.LogError(String.Format("Connection timeout for SMTP: {0:0.00} sec", SMTPSocket.TIMEOUT / 1000), False)
                Log.LogError(String.Format("From domain: {0}", DomainFrom), False)
            Else
                Log.LogError(String.Format("Sending all E-mail to: {0}", CustomMailServer), False)
            End If
            Log.LogError(String.Format("SMTP Port: {0}", SMTPRecord.SMTP_PORT), False)
            Log.LogError("--------------------------------------------------", False)

            'Check for valid SQL Server.
            Try
                Using srv As New DatabaseManager(ServerName, "master")
                    ' Startup is refused unless the central database that lists the client
                    ' databases exists on the server.
                    If srv.ExecuteScalar("SELECT Count(*) FROM dbo.sysdatabases WHERE Name = 'TeamLicense'") = 0 Then
                        Log.LogError("Error: Specified server does not contain a TeamLicense database.", False)
                        Return False
                    End If

                    'Check for Stored Procedure.
                    srv.ChangeDatabase("TeamLicense")
                    ' A procedure that already exists is reported, with its first two lines logged
                    ' to show which machine created it, and is then replaced.
                    If srv.ExecuteScalar("SELECT Count(*) FROM sysobjects WHERE Type = 'P' AND Name = 'SYS_GetAvailableEmails'") > 0 Then
                        Log.LogError("Warning: Specified server may already have an instance of E-mail Engine running or the previous instance was incorrectly shutdown.", False)
                        Dim sp As String = CType(srv.ExecuteScalar("SELECT Text FROM syscomments WHERE ID = Object_ID('SYS_GetAvailableEmails','P')"), String)
                        Dim pos1 = sp.IndexOf(Chr(10))
                        Dim pos2 = sp.IndexOf(Chr(10), pos1 + 1)
                        Log.LogError("Warning: First 2 Lines of the SP" & vbNewLine & sp.Substring(0, pos2), False)
                        srv.ExecuteNonQuery("DROP PROCEDURE dbo.SYS_GetAvailableEmails")
                    End If
                    Dim sb As New StringBuilder(2000)
                    sb.AppendLine("CREATE PROCEDURE dbo.SYS_GetAvailableEmails")
                    ' The header comment inside the procedure records the machine and account that
                    ' created it, which the warning above reads back.
                    sb.Append("--Created From ").Append(Environment.MachineName).Append(".").Append(Environment.UserDomainName).Append("\").AppendLine(Environment.UserName)
                    sb.AppendLine("    @InitialQuery" & vbTab & "bit = 0").AppendLine().AppendLine("AS").AppendLine()
                    sb.AppendLine("SET NOCOUNT ON").AppendLine("DECLARE @cnt int,@i int,@Name varchar(128)").AppendLine()
                    sb.AppendLine("CREATE TABLE #DBs (ID int identity(1,1),DatabaseName varchar(128))").AppendLine()
                    sb.AppendLine("INSERT #DBs (DatabaseName)").AppendLine("SELECT")
                    sb.AppendLine("    S.DatabaseName").AppendLine("FROM").AppendLine("    TeamLicense.dbo.tblSEC_WinTeamDatabases AS S")
                    sb.AppendLine().AppendLine("    INNER JOIN master.dbo.sysdatabases AS db")
                    sb.AppendLine("    ON db.Name = S.DatabaseName").AppendLine("WHERE")
                    ' Collects candidate databases from the central list that also exist in
                    ' sysdatabases, filtered on client number and status bits.
                    sb.AppendLine("    S.ClientNumber < 99999").AppendLine("    AND ((db.status & 1024) = 0) AND ((db.status & 32) = 0)")

                    'Add in the databases context.
                    If IsBlank(Databases) Then
                        Databases = GetINIValue(iniText, "Databases", "string", "")
                    End If
                    If Not IsBlank(Databases) Then
                        ' The filter text is placed in SQL as written, so it must be a
                        ' comma-separated list of quoted names, for example 'DbA','DbB'.
                        sb.Append("    AND (db.Name IN (").Append(Databases).AppendLine("))")
                    End If

                    sb.AppendLine().AppendLine("SET @cnt = (SELECT Count(*) FROM #DBs)")
                    sb.AppendLine().AppendLine("SET @i = 1").AppendLine("WHILE @i <= @cnt").AppendLine("BEGIN")
                    sb.AppendLine("    SET @Name = (SELECT DatabaseName FROM #DBs WHERE ID = @i)")
                    sb.AppendLine("    IF @Name IS NOT NULL").AppendLine("    BEGIN")
                    ' Dynamic SQL removes databases whose version value is below the threshold, so
                    ' later queries only read databases known to have the e-mail tables.
                    sb.AppendLine("        EXEC('IF (SELECT (Version * 10000) + (BuildVersion * 1000)" &
                        " FROM [' + @Name + '].dbo.tblSYS_WinTeamD_Version) < 50230 DELETE #DBs WHERE ID = ' + @i)")
                    sb.AppendLine("    END").AppendLine("    SET @i = @i + 1").AppendLine("END")
                    ' Rows from every database are collected into one temporary table so the
                    ' engine receives a single result set per poll.
                    sb.AppendLine().AppendLine("CREATE TABLE #Emails (DatabaseName varchar(128),ID int,FromEmail varchar(75),ToEmail varchar(500),CCEmail varchar(500),BCCEmail varchar(500),Subject varchar(250),Body text,InvoiceNumber int,SendStatus tinyint)")
                    sb.AppendLine("SET @i = 1").AppendLine("WHILE @i <= @cnt").AppendLine("BEGIN")
                    sb.AppendLine("    SET @Name = (SELECT DatabaseName FROM #DBs WHERE ID = @i)").AppendLine("    IF @Name IS NOT NULL")
                    sb.AppendLine("    BEGIN").AppendLine("    EXEC('").AppendLine("INSERT #Emails").Append("    (DatabaseName,")
                    sb.AppendLine("ID,FromEmail,ToEmail,CCEmail,BCCEmail,Subject,Body,InvoiceNumber,SendStatus)")
                    sb.AppendLine("SELECT").Append("    ''' + @Name + ''',E.ID,E.FromEmail,E.ToEmail,E.CCEmail,E.BCCEmail,E.Subject,E.Body,")
                    sb.AppendLine("H.InvoiceNumber,E.SendStatus").AppendLine("FROM").AppendLine("    (SELECT")
                    sb.AppendLine("        *").AppendLine("    FROM [' +")
                    sb.AppendLine("        @Name + '].dbo.tblSYS_Emails").AppendLine("    WHERE")
                    ' Only rows with no DateSent are read; on the first poll @InitialQuery=1 also
                    ' returns unsent rows that already have a status, such as ones marked in
                    ' progress by an earlier run, and later polls only return rows with no status.
                    sb.AppendLine("        DateSent IS NULL").AppendLine("        AND (' + @InitialQuery + ' = 1 OR SendStatus IS NULL)")
                    sb.AppendLine("    ) AS E").AppendLine()
                    sb.AppendLine("    LEFT JOIN").AppendLine("    (SELECT").AppendLine("        EmailID,").AppendLine("        MAX(InvoiceNumber) AS InvoiceNumber")
                    sb.AppendLine("    FROM [' +").AppendLine("        @Name + '].dbo.tblAR_Customers_Communication_History").AppendLine("    WHERE")
                    sb.AppendLine("        DeliveryMethodID = 2").AppendLine("    GROUP BY").AppendLine("        EmailID").AppendLine("    ) AS H")
                    sb.AppendLine("    ON H.EmailID = E.ID").AppendLine("ORDER BY").AppendLine("    E.DateAdded Asc").AppendLine("')")
                    sb.AppendLine("    END").AppendLine("    SET @i = @i + 1").AppendLine("END").AppendLine()
                    ' The procedure returns the collected rows and drops its temporary tables
                    ' within the same call.
                    sb.AppendLine("SELECT * FROM #Emails").AppendLine("DROP TABLE #DBs").AppendLine("DROP TABLE #Emails")

                    'Run the SP creating code.
                    srv.ExecuteNonQuery(sb.ToString())
                End Using

                'Create the threads and start them.
                ReDim sender(0 To SendThreads)
                Try
                    ' Threads are background threads, so they do not keep the process alive once
                    ' the service or message loop ends.
                    For i As Integer = 0 To SendThreads - 1
                        sender(i) = New Thread(New ThreadStart(AddressOf SenderTick))
                        sender(i).Name = i.ToString()
                        sender(i).IsBackground = True
                        sender(i).Start()

                        'Sleep for 1/3rd of a second.
                        'Needed to insure that initial query works when multiple emails are immediately
                        '   added to the email queue.
                        Thread.Sleep(333)
                    Next
                Catch ex As Exception
                    Log.LogError(ex, False)
                End Try

                'Connect to the server and start the timer.
                timer = New Thread(AddressOf ServerTick)
                timer.IsBackground = True
                timer.Name = ""
                timer.Start()

                Return True
            Catch ex As Exception
                Log.LogError(ex, False)
                Return False
            End Try
        Catch ex As Exception
            Log.LogError(ex, False)
            Return False
        End Try
    End Function

#End Region

#Region "Email Opperations"

    'Connect to the SQL Server and check for valid emails on a timer.
    Private Shared Sub ServerTick()
        ' The first pass calls the procedure in initial mode; every later pass uses the normal
        ' mode.
        Try
            Dim initial As Boolean = True

            'Connect to the SQL Server.
            Using srv As New DatabaseManager(ServerName, "master")
                ' One connection is opened here and reused for every poll until shutdown; a failed
                ' connect ends the timer thread after logging.
                If Not srv.Connect Then
                    Throw Log.EmailError("Failed to connect to server (" & ServerName & ").")
                End If

                Do
                    Try
                        CheckEmails(srv, initial)
                    Catch ex As Exception
                        Log.LogError(ex, False)
                    End Try

                    initial = False

                    If stopSending Then Exit Do

                    ' TimerSleeping is raised only for the sleep, so shutdown waits on the timer
                    ' while it is querying and releases it while it is sleeping.
                    TimerSleeping = True
                    Thread.Sleep(ServerTimer)
                    TimerSleeping = False
                Loop While Not stopSending

                Exit Sub
            End Using
        Catch ex As Exception
            Log.LogError(ex, False)
        End Try
    End Sub

    'Check to see if there are any emails to send.
    Private Shared Sub CheckEmails(ByVal srv As DatabaseManager, ByVal initial As Boolean)
        ' Creating a file named exit.txt beside the executable asks a running engine to stop; it
        ' is deleted first so the next start does not exit at once.
        Dim exitFile As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName) & "\exit.txt"

        If File.Exists(exitFile) Then
            File.Delete(exitFile)

            StopSendingEmails(False)
            System.Windows.Forms.Application.Exit()
            Exit Sub
        End If

        ' Switching to the central database is needed each time because the procedure lives there.
        Using newEmails As New DataTable
            srv.ChangeDatabase("TeamLicense")
            If initial Then
                srv.ExecuteFill(newEmails, "EXEC dbo.SYS_GetAvailableEmails 1")
            Else
                srv.ExecuteFill(newEmails, "EXEC dbo.SYS_GetAvailableEmails")
            End If
            Log.LogError(String.Format("Checking {0}. Found {1} E-mail(s). {2} in queue.", ServerName, newEmails.Rows.Count,
                emailList.Count), False)
            ' Nothing to do when no rows came back; the working lists below are created only when
            ' needed.
            If newEmails.Rows.Count = 0 Then Exit Sub
            Dim finalRecipients As New List(Of Recipient)
            Dim toRecipients As New List(Of Recipient)
            Dim toCC As New List(Of Recipient)
            Dim toBCC As New List(Of Recipient)
            Dim randID As New Rand

            'Start converting these to E-mails and put them onto the list.
            Do Until newEmails.Rows.Count = 0
                ' Picks the row at an index taken from Rand.nextInt() modulo the number of rows
                ' left, so rows are not handled strictly in the order the procedure returned.
                Dim row As DataRow = newEmails.Rows(randID.nextInt() Mod newEmails.Rows.Count)
                Dim mail As New Email(row.Item("DatabaseName").ToString(), CType(IsBlank(row.Item("ID"), 0), Integer),
                    row.Item("ToEmail").ToString(), row.Item("FromEmail").ToString(),
                    row.Item("CCEmail").ToString(), row.Item("BCCEmail").ToString(),
                    row.Item("Subject").ToString(), row.Item("Body").ToString(),
                    row.Item("InvoiceNumber").ToString())

                'Check for bad entries in the email table.
                If IsBlank(row.Item("DatabaseName")) OrElse IsBlank(row.Item("ID")) OrElse IsBlank(row.Item("ToEmail")) OrElse IsBlank(row.Item("FromEmail")) Then
                    ' Rows missing the database name or ID are logged and dropped with no status
                    ' update; rows missing only the To or From address are also marked Failed.
                    Log.LogError("Bad entry in the E-mail table.", False)
                    If IsBlank(row.Item("ToEmail")) OrElse IsBlank(row.Item("FromEmail")) Then
                        mail.errorMsg = "E-mail does not have either To E-mail addr. or From E-mail addr. specified."
                        mail.updateStatus(srv, Email.SendStatus.Failed)
                    End If
                    ' Deleting the row and accepting the change removes it from Rows, which
                    ' shrinks the count that ends the loop.
                    row.Delete()
                    newEmails.AcceptChanges()
                    Continue Do
                End If

                'Check for custom mail server.
                If IsBlank(CustomMailServer) Then
                    'Check proper domain addresses in TO/CC/BCC.
                    finalRecipients.Clear()
                    toRecipients.Clear()
                    toCC.Clear()
                    toBCC.Clear()
                    ' Without a custom server, delivery goes to each recipient's own domain, so
                    ' To, CC and BCC are parsed separately and any parse messages are joined into
                    ' errorMsg.
                    mail.errorMsg = Recipient.addRecipients(toRecipients, mail.toEmail, Nothing, True)
                    mail.errorMsg &= Recipient.addRecipients(toCC, mail.ccEmail, Nothing, True)
                    mail.errorMsg &= Recipient.addRecipients(toBCC, mail.bccEmail, Nothing, True)
                    finalRecipients.AddRange(toRecipients)
                    finalRecipients.AddRange(toCC)
                    finalRecipients.AddRange(toBCC)
                    If finalRecipients.Count = 0 Then
                        mail.updateStatus(srv, Email.SendStatus.Failed)
                    End If

                    'Sort the recipients by their domains.
                    finalRecipients.Sort((Function(x, y) As Integer
                        ' All four lists are sorted with the same domain comparison, so recipients
                        ' of one domain sit together in the same relative order in each list.
                        Return IIf(x.domain > y.domain, 1,
                                    IIf(x.domain = y.domain, 0, -1))
                    End Function))
                    toRecipients.Sort((Function(x, y) As Integer
                        Return IIf(x.domain > y.domain, 1,
                                    IIf(x.domain = y.domain, 0, -1))
                    End Function))
                    toCC.Sort((Function(x, y) As Integer
                        Return IIf(x.domain > y.domain, 1,
                                    IIf(x.domain = y.domain, 0, -1))
                    End Function))
                    toBCC.Sort((Function(x, y) As Integer
                        Return IIf(x.domain > y.domain, 1,
                                    IIf(x.domain = y.domain, 0, -1))
                    End Function))

                    'Count the number of different domains.
                    Dim j As Integer = 0
                    ' i, k and ind are cursors into the To, CC and BCC lists; since the lists are
                    ' sorted the same way, each cursor only moves forward.
                    Dim i As Integer = 0
                    Dim k As Integer = 0
                    Dim ind As Integer = 0
                    ' Every per-domain copy shares this parent ID, which is the key for its header
                    ' and for later status updates.
                    Dim pID As Integer = mail.parentID
                    Dim emails As New List(Of Email)

                    'For each domain.
                    Do While j < finalRecipients.Count
                        ' The first domain reuses the Email already built; each later domain gets
                        ' a new Email carrying the same parent ID.
                        If j > 0 Then
                            mail = New Email(row.Item("DatabaseName").ToString(), CType(IsBlank(row.Item("ID"), 0), Integer),
                                row.Item("ToEmail").ToString(), row.Item("FromEmail").ToString(),
                                row.Item("CCEmail").ToString(), row.Item("BCCEmail").ToString(),
                                row.Item("Subject").ToString(), row.Item("Body").ToString(),
                                row.Item("InvoiceNumber").ToString(), pID)
                        End If
                        Dim domain As String = finalRecipients(j).domain
                        Dim newList As New List(Of Recipient)
                        'Add the recipients to the list.
                        'To
                        Do While i < toRecipients.Count AndAlso toRecipients(i).domain = domain
                            newList.Add(toRecipients(i))
                            i += 1
                        Loop
                        'CC
                        Do While k < toCC.Count AndAlso toCC(k).domain = domain
                            newList.Add(toCC(k))
                            k += 1
                        Loop
                        'BCC
                        Do While ind < toBCC.Count AndAlso toBCC(ind).domain = domain
                            newList.Add(toBCC(ind))
                            ind += 1
                        Loop
                        mail.recipients = newList
                        emails.Add(mail)

                        'Skip all other duplicate domain entries.
                        j += 1
                        ' Skips the remaining recipients of this domain in the combined list, so j
                        ' lands on the next domain.
                        Do While j < finalRecipients.Count AndAlso finalRecipients(j).domain = domain
                            j += 1
                        Loop
                    Loop

                    ' Only one status update to InProgress is made for the whole set, and nothing
                    ' is queued if it fails.
                    If emails.Count > 0 AndAlso mail.updateStatus(srv, Email.SendStatus.InProgress) Then
                        'Add an EmailHeader and Email to the list.
                        SyncLock emailHeaderList
                            ' The header is registered before any copy is queued, so a sender
                            ' never dequeues an e-mail whose header is missing.
                            emailHeaderList.Add(pID, New EmailHeader(emails))
                        End SyncLock
                        For j = 0 To emails.Count - 1
                            SyncLock emailList
                                emailList.Enqueue(emails(j))
                            End SyncLock
                        Next
                    End If
                Else
                    ' With a custom server and no user name, recipients go into one list and the
                    ' message is sent through the same path as direct delivery; with a user name,
                    ' sendCustom is used instead.
                    If IsBlank(CustomMailUserName) Then
                        Dim customRecipients As New List(Of Recipient)
                        mail.errorMsg = Recipient.addRecipients(customRecipients, mail.toEmail, Nothing, True)
                        mail.errorMsg &= Recipient.addRecipients(customRecipients, mail.ccEmail, Nothing, True)
                        mail.errorMsg &= Recipient.addRecipients(customRecipients, mail.bccEmail, Nothing, True)
                        mail.recipients = customRecipients
                    End If

                    If mail.updateStatus(srv, Email.SendStatus.InProgress) Then
                        SyncLock emailHeaderList
                            ' Custom-server messages get a header with no per-domain list because
                            ' the row is sent as one message.
                            emailHeaderList.Add(mail.parentID, New EmailHeader(Nothing))
                        End SyncLock
                        SyncLock emailList
                            emailList.Enqueue(mail)
                        End SyncLock
                    End If
                End If

                'Remove that row.
                row.Delete()
                newEmails.AcceptChanges()
                ' Stops converting rows as soon as shutdown starts, leaving the rest unmarked for
                ' the next start.
                If stopSending Then Exit Sub
            Loop
        End Using
    End Sub

    'Start up the thread for sending emails.
    Private Shared Sub SenderTick()
        Try
            ' Each sender keeps its own connection, so status updates from different threads do
            ' not share a DatabaseManager.
            Using srv As New DatabaseManager(ServerName, "master")
                Do
                    'Try sending out E-mails when they are present.
                    Try
                        ' Errors are logged and the loop continues, so one bad message does not
                        ' end the thread.
                        ProcessEmails(srv)
                    Catch ex As Exception
                        Log.LogError(ex, False)
                    End Try

                    If stopSending Then Exit Do
                    Thread.Sleep(SendWait)
                Loop While Not stopSending
            End Using
        Catch ex As Exception
            Log.LogError(ex, False)
        End Try
    End Sub

    'Send the emails out in the dataset provided.
    Private Shared Sub ProcessEmails(ByVal srv As DatabaseManager)
        ' Runs until the queue looks empty; the count is checked again under the lock because
        ' another sender may have taken the last item.
        Do While emailList.Count > 0
            Dim mail As Email = Nothing
            SyncLock emailList
                If emailList.Count > 0 Then
                    mail = emailList.Dequeue()

                    'Check to see if this email should wait a little while.
                    If DateTime.Now.Ticks < mail.waitUntil Then
                        ' A message that is not due yet goes back to the tail and this pass ends,
                        ' so the thread sleeps SendWait before looking again.
                        emailList.Enqueue(mail)
                        Exit Do
                    End If
                End If
            End SyncLock

            'Check to see if we were able to grab an email.
            If mail Is Nothing Then Exit Sub

            'Check for bad entries in the email table.
            If Not IsBlank(mail.toEmail) Then
                ' A message whose To address was cleared only needs its status saved again, so
                ' sending is skipped.
                Try
                    'Find the appropriate attachments.
                    mail.getAttachments(srv)

                    'Send out the email.
                    If IsBlank(CustomMailServer) OrElse IsBlank(CustomMailUserName) Then
                        ' A failed send that set waitUntil is requeued for a retry, and its status
                        ' is not written until a later attempt.
                        If Not mail.send() Then
                            'Check for mini-delay.
                            If mail.waitUntil > 0 Then
                                SyncLock emailList
                                    emailList.Enqueue(mail)
                                End SyncLock
                                Continue Do
                            End If
                        End If
                    Else
                        mail.sendCustom()
                    End If
                Catch ex As Exception
                    ' Any exception while fetching attachments or sending marks the message Failed
                    ' so that status is still written below.
                    mail.status = Email.SendStatus.Failed
                    Log.LogError(ex, False)
                End Try
            End If

            'Adding delay if needed.
            If Not mail.updateStatus(srv) Then
                ' When writing the status fails, the To address is cleared so a later pass only
                ' retries the status update and does not send the message again.
                mail.toEmail = ""
                mail.waitUntil = DateTime.Now.Ticks + Email.MINI_DELAY
                SyncLock emailList
                    emailList.Enqueue(mail)
                End SyncLock
            ElseIf DelayAfter > 100 Then
                ' The pause after each successful update throttles the rate at which a thread
                ' sends.
                Thread.Sleep(DelayAfter)
            End If
        Loop
    End Sub

#End Region

#Region "Email Header Sync"

    ''' <summary>
    ''' Disposes the attachments shared by every copy of a parent e-mail and removes its header; a
    ''' missing parent ID does nothing.
    ''' </summary>
    Public Shared Sub removeEmailHeader(ByVal parentID As Integer)
        SyncLock emailHeaderList
            Dim eh As EmailHeader = CType(emailHeaderList.Item(parentID), EmailHeader)
            If Not eh Is Nothing AndAlso Not eh.attachments Is Nothing Then
                eh.attachments.Dispose()
            End If
            emailHeaderList.Remove(parentID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when no header is registered for the parent ID.
    ''' </summary>
    Public Shared Function getEmailHeader(ByVal parentID As Integer) As EmailHeader
        SyncLock emailHeaderList
            Return CType(emailHeaderList.Item(parentID), EmailHeader)
        End SyncLock
    End Function

#End Region

#Region "Generic Functions"

    ''' <summary>
    ''' Nothing, DBNull and the empty string count as blank; whitespace, zero and False do not.
    ''' </summary>
    Public Shared Function IsBlank(ByVal Val As Object) As Boolean
        Return (Val Is Nothing) OrElse (Val Is DBNull.Value) OrElse ((TypeOf Val Is String) AndAlso String.IsNullOrEmpty(Val.ToString()))
    End Function

    ''' <summary>
    ''' Returns DefaultVal for any value the single-argument IsBlank treats as blank, otherwise the
    ''' value unchanged.
    ''' </summary>
    Public Shared Function IsBlank(ByVal Val As Object, ByVal DefaultVal As Object) As Object
        If Val Is Nothing OrElse Val Is DBNull.Value OrElse ((TypeOf Val Is String) AndAlso String.IsNullOrEmpty(Val.ToString())) Then
            Return DefaultVal
        End If
        Return Val
    End Function

    ''' <summary>
    ''' Reads EmailEngine.ini beside the executable, or EmailEngine plus num when num is given; a
    ''' missing or unreadable file gives an empty string, so every setting falls back to its
    ''' default.
    ''' </summary>
    Public Shared Function GetINIText(Optional ByVal num As String = "") As String
        Try
            Return My.Computer.FileSystem.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName) & "\EmailEngine" & num & ".ini")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the first place where the key followed by = appears, ignoring case, and reads up to
    ''' the end of that line.
    ''' </summary>
    Public Shared Function GetINIValue(ByVal text As String, ByVal Key As String, ByVal ConvertType As String, ByVal DefaultVal As Object) As Object
        'Get the location of the value.
        Dim ind As Integer = text.IndexOf(Key & "=", StringComparison.InvariantCultureIgnoreCase)
        If ind < 0 Then Return DefaultVal

        'Get the end of the value.
        Dim crPos As Integer = text.IndexOf(Chr(13), ind)
        ' The value ends at whichever of CR or LF comes first, or at the end of the text when
        ' neither follows.
        Dim endPos As Integer = text.IndexOf(Chr(10), ind)
        endPos = IIf(endPos >= 0 AndAlso (crPos < 0 OrElse endPos < crPos), endPos, crPos)
        If endPos < 0 Then endPos = text.Length

        'Read in the actual value from the string.
        Try
            ' Example: for "ServerTimer=5000" followed by CR LF, ind is 0, the value starts at 12
            ' and ends at CR at 16, giving "5000".
            text = text.Substring(ind + Key.Length + 1, endPos - (ind + Key.Length + 1)).Trim()

            If String.IsNullOrEmpty(text) Then
                Return DefaultVal
            End If

            'Convert and return the value.
            Select Case ConvertType.ToLower()
                ' A failed conversion, such as "abc" for an int, is caught below and returns
                ' DefaultVal.
                Case "int"
                    Return CType(text, Integer)
                Case "boolean"
                    Return CType(text, Boolean)
                Case Else
                    Return text
            End Select
        Catch
            Return DefaultVal
        End Try
    End Function

    ''' <summary>
    ''' Accepts a server certificate only when it has no SSL policy errors; it is installed for the
    ''' whole process once a custom mail server is set.
    ''' </summary>
    Public Shared Function CertificateCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

#End Region
End Class
