Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports PrintMonitorService
Imports PrintMonitorShared
Imports SmtpServer
Imports SmtpServer.Authentication
Imports Xunit

' Each test makes its own folder the current one, where the code's Windows paths and the stand-in's
' windows-host.json resolve, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so the constructor and Dispose bracket every test.
''' The current folder moves into a fresh temporary folder and back, and that folder is then deleted
''' with everything the test and the service wrote into it.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private Const LogFolder As String = "C:\ProgramData\PrintMonitor\Logs"
    Private Const SpoolFolder As String = "C:\Windows\System32\spool\PRINTERS"

    ''' <summary>
    ''' The field initializer captures this value before the constructor body changes the current
    ''' folder.
    ''' </summary>
    Private ReadOnly _previousFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory().FullName

    Public Sub New()
        Directory.SetCurrentDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is restored before the delete so that the folder being removed is no longer
        ' the process's current one, which Windows will not delete.
        Directory.SetCurrentDirectory(_previousFolder)
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Writes windows-host.json, with ' standing for " to keep the JSON readable here.
    ''' </summary>
    Private Shared Sub WriteState(spooler As String, Optional printers As String = "", Optional jobs As String = "", Optional errorEvents As String = "")
        ' The swap of ' for " runs on the finished text, so no argument may hold a ' of its own.
        ' The empty defaults leave each array empty: WriteState("Running") gives a running Spooler
        ' with no printers, jobs or events.
        File.WriteAllText("windows-host.json",
            $"{{'Services': {{'Spooler': '{spooler}'}}, 'Win32_Printer': [{printers}], 'Win32_PrintJob': [{jobs}],
                'EventLogs': {{'Microsoft-Windows-PrintService/Operational': [{errorEvents}]}}}}".Replace("'", """"))
    End Sub

    Private Shared Function Job(printer As String, id As Integer, owner As String, document As String, submitted As Date) As String
        Return $"{{'Name': '{printer}, {id}', 'JobId': {id}, 'Owner': '{owner}', 'Document': '{document}',
                   'TimeSubmitted': '{Dmtf(submitted)}'}}"
    End Function

    Private Shared Function Dmtf(time As Date) As String
        Return $"{time.ToUniversalTime():yyyyMMddHHmmss}.000000+000"
    End Function

    Private Shared Function State() As JsonNode
        Return JsonNode.Parse(File.ReadAllText("windows-host.json"))
    End Function

    Private Shared Function ReadLog() As String
        ' Only today's file is read. An absent file reads as an empty string, which lets
        ' WaitForLog poll before the service has logged anything.
        Dim logFile = Path.Combine(LogFolder, $"Log_{Date.Now:yyyyMMdd}.txt")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    Private Shared Function WaitForLog(expected As String) As String
        ' The log is polled every 100 ms for up to 30 seconds. On timeout the log is returned as
        ' it stands, so the caller's assertions report which text is missing.
        Dim deadline = Date.Now.AddSeconds(30)
        While Not ReadLog().Contains(expected) AndAlso Date.Now < deadline
            Thread.Sleep(100)
        End While
        Return ReadLog()
    End Function

    ''' <summary>
    ''' Runs PrintMonitorWorker, registered as Program registers it, with the shipped settings and the
    ''' given changed settings ("Section:Name=value"), until the log shows the expected text; returns the log.
    ''' </summary>
    Private Shared Function RunOneCycle(expected As String, ParamArray changedSettings As String()) As String
        ' Disposing the provider at the end of the Using disposes the singletons it built. The log
        ' is read before the stop, so it holds at least the cycle that wrote the expected text.
        Using provider = BuildServices(changedSettings)
            Dim worker = provider.GetRequiredService(Of PrintMonitorWorker)()
            worker.StartAsync(CancellationToken.None).Wait()
            Dim log = WaitForLog(expected)
            worker.StopAsync(CancellationToken.None).Wait()
            Return log
        End Using
    End Function

    Private Shared Function BuildServices(changedSettings As String()) As ServiceProvider
        ' The in-memory values are added after the JSON file, so they override the shipped ones.
        ' Split with a count of 2 keeps any later '=' in the value:
        ' "MailSettings:EncPassword=ab==" gives key "MailSettings:EncPassword" and value "ab==". A
        ' setting with no '=', or a key given twice, throws here.
        Dim configuration = New ConfigurationBuilder().
            AddJsonFile(Path.Combine(AppContext.BaseDirectory, "appsettings.json")).
            AddInMemoryCollection(changedSettings.Select(Function(o) o.Split("="c, 2)).
                ToDictionary(Function(kv) kv(0), Function(kv) CStr(kv(1)))).
            Build()

        ' Each class is a singleton of this one provider, so everything resolved from it shares
        ' one Logger. The Logging section binds to LoggerSettings.
        Dim services As New ServiceCollection()
        services.Configure(Of MonitorSettings)(configuration.GetSection("MonitorSettings"))
        services.Configure(Of MailSettings)(configuration.GetSection("MailSettings"))
        services.Configure(Of LoggerSettings)(configuration.GetSection("Logging"))
        services.AddSingleton(Of Logger)()
        services.AddSingleton(Of EventAnalyzer)()
        services.AddSingleton(Of PrinterAnalyzer)()
        services.AddSingleton(Of QueueMonitor)()
        services.AddSingleton(Of QueueCleaner)()
        services.AddSingleton(Of PrintMonitorWorker)()
        Return services.BuildServiceProvider()
    End Function

    <Fact>
    Public Sub StartSeedsConfigRestartsStoppedSpoolerAndCleansOldLogs()
        ' The Spooler starts Stopped and the only job is fresh. The old log's write time is set 60
        ' days back, and the test requires the service to delete that log.
        WriteState("Stopped", jobs:=Job("Compta", 12, "alice", "facture.pdf", Date.Now))
        Directory.CreateDirectory(LogFolder)
        Dim oldLog = Path.Combine(LogFolder, "Log_20200101.txt")
        File.WriteAllText(oldLog, "old")
        File.SetLastWriteTime(oldLog, Date.Now.AddDays(-60))

        ' The built service runs as its own process with the test folder as working directory, so
        ' it reads the same windows-host.json. Kill(True) ends its whole process tree once the
        ' restart is logged.
        Using service = Process.Start(New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "PrintMonitorService.dll")) With {
            .WorkingDirectory = _folder, .RedirectStandardOutput = True})
            Dim log = WaitForLog("Spooler redémarré")
            service.Kill(True)
            service.WaitForExit()

            Assert.True(File.Exists("C:\ProgramData\PrintMonitor" & Path.DirectorySeparatorChar & "appsettings.json"))
            ' (?s) lets .* cross line breaks, so the stop must be logged before the restart.
            Assert.Matches("(?s)Spooler arrêté.*Spooler redémarré", log)
            ' A single fresh job must not flag a printer.
            Assert.DoesNotContain("Imprimante suspecte", log)
            Assert.Equal("Running", State()("Services")("Spooler").ToString())
            Assert.False(File.Exists(oldLog))
        End Using
    End Sub

    <Fact>
    Public Sub BusiestPrinterIsReportedWithDriverAndEachOwnerOnce()
        ' Compta holds three jobs and Accueil one, so Compta is the busiest. Its hour-old job is
        ' what raises the alert, since PrinterWithFreshJobsAloneRaisesNoAlert shows that fresh
        ' jobs alone do not.
        WriteState("Running",
                   printers:="{'Name': 'Compta', 'DriverName': 'HP Universal Printing PCL 6'}, {'Name': 'Accueil', 'DriverName': 'Brother'}",
                   jobs:=String.Join(",", Job("Accueil", 3, "carol", "plan.xlsx", Date.Now),
                                     Job("Compta", 12, "alice", "a.pdf", Date.Now.AddHours(-1)), Job("Compta", 13, "bob", "b.pdf", Date.Now),
                                     Job("Compta", 14, "alice", "c.pdf", Date.Now)))

        Dim log = RunOneCycle("Nombre de jobs")

        Assert.Contains("Imprimante suspecte : Compta", log)
        Assert.Contains("Pilote suspect : HP Universal Printing PCL 6", log)
        ' The 3 counts Compta's jobs only, not all four in the queue.
        Assert.Contains("Nombre de jobs : 3", log)
        ' Assert.Equal compares in order, so each owner must appear once, alice (jobs 12 and 14)
        ' before bob.
        Assert.Equal({" - alice", " - bob"}, log.Split(Environment.NewLine).Where(Function(line) line.StartsWith(" - ")))
    End Sub

    <Fact>
    Public Sub PrinterWithoutWin32PrinterEntryHasUnknownDriver()
        ' Disparue has an hour-old job but no Win32_Printer entry to give its driver.
        WriteState("Running", jobs:=Job("Disparue", 5, "alice", "a.pdf", Date.Now.AddHours(-1)))

        Assert.Contains("Pilote suspect : Inconnu", RunOneCycle("Pilote suspect"))
    End Sub

    <Fact>
    Public Sub PrinterWithFreshJobsAloneRaisesNoAlert()
        WriteState("Running", jobs:=Job("Compta", 12, "alice", "a.pdf", Date.Now))

        ' One check, as ExecuteAsync runs it each cycle; it logs nothing when there is no alert.
        Using provider = BuildServices({})
            ' CheckSpooler is private, so it is reached through reflection, and the worker's loop
            ' is never started. If the method is renamed, GetMethod returns Nothing and the call
            ' throws NullReferenceException.
            GetType(PrintMonitorWorker).GetMethod("CheckSpooler", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(provider.GetRequiredService(Of PrintMonitorWorker)(), Nothing)
        End Using

        ' ReadLog gives an empty string both when no log file exists and when the file is empty.
        Assert.Equal("", ReadLog())
    End Sub

    <Fact>
    Public Sub QueueOverMaxJobsIsPurged()
        ' The three jobs exceed MaxJobs of 2 only as a queue total, since Compta alone holds two.
        ' The .SPL file gives the purge something to empty from the spool folder.
        WriteState("Running", jobs:=String.Join(",", Job("Compta", 12, "alice", "a.pdf", Date.Now),
                                                 Job("Compta", 13, "bob", "b.pdf", Date.Now), Job("Accueil", 3, "bob", "c.pdf", Date.Now)))
        Directory.CreateDirectory(SpoolFolder)
        File.WriteAllText(Path.Combine(SpoolFolder, "00012.SPL"), "data")

        Dim log = RunOneCycle("Nombre de jobs : 3", "MonitorSettings:MaxJobs=2")

        Assert.Contains("Nombre de jobs : 3", log)
        Assert.Empty(Directory.GetFiles(SpoolFolder))
        ' Whatever the purge does to the Spooler, it must be Running again afterwards.
        Assert.Equal("Running", State()("Services")("Spooler").ToString())
    End Sub

    <Fact>
    Public Sub StaleJobIsDescribedAndDeleted()
        ' With JobTimeoutMinutes at 30, job 12 at 45 minutes is stale, while job 13, just
        ' submitted, is not.
        WriteState("Running", jobs:=String.Join(",", Job("Compta", 12, "alice", "facture.pdf", Date.Now.AddMinutes(-45)),
                                                 Job("Compta", 13, "bob", "devis.docx", Date.Now)))

        Dim log = RunOneCycle("Ancienneté", "MonitorSettings:JobTimeoutMinutes=30")

        Assert.Contains("Jobs bloqués : 1", log)
        ' \r?\n accepts either line ending. The age is shown in whole minutes, 45 here, although
        ' the job is a few seconds older.
        Assert.Matches("Document bloqué : facture.pdf\r?\nDocument Id : 12\r?\nUtilisateur : alice\r?\nAncienneté : 45 minutes", log)
        Assert.DoesNotContain("devis.docx", log)
        Assert.Equal({13}, State()("Win32_PrintJob").AsArray().Select(Function(j) CInt(j("JobId"))))
    End Sub

    <Fact>
    Public Sub SpoolerMemoryOverLimitIsReported()
        ' The limit of -1 set below makes the 0 MB reading exceed it, so the memory alert is
        ' always logged.
        WriteState("Running")

        ' No spoolsv process runs here, which reads as 0 MB.
        Assert.Contains("Mémoire : 0 MB", RunOneCycle("Mémoire", "MonitorSettings:MaxSpoolerMemoryMb=-1"))
    End Sub

    <Fact>
    Public Sub AtMostTenRecentErrorEventsAreReported()
        ' The test expects event 99 (Level 4) and event 98 (20 days old) to be left out. Of the
        ' twelve recent Level 2 events, only ids 1 to 10 may be reported, in order.
        WriteState("Running", errorEvents:=$"{{'Id': 99, 'Level': 4, 'TimeCreated': '{Dmtf(Date.Now)}'}}, " &
                                           $"{{'Id': 98, 'Level': 2, 'TimeCreated': '{Dmtf(Date.Now.AddDays(-20))}'}}, " &
                                           String.Join(",", Enumerable.Range(1, 12).Select(Function(id) $"{{'Id': {id}, 'Level': 2, 'TimeCreated': '{Dmtf(Date.Now)}'}}")))

        Dim log = RunOneCycle("Evénements récents")

        Assert.Equal(Enumerable.Range(1, 10).Select(Function(id) $"EventID={id}"),
                     log.Split(Environment.NewLine).Where(Function(line) line.StartsWith("EventID=")))
    End Sub

    <Fact>
    Public Sub AlertIsMailedWithTheDecryptedPassword()
        WriteState("Running")
        ' The system chooses the port, so the SMTP server does not clash with a port in use.
        Dim port = GetFreePort()
        Dim received As New List(Of MimeKit.MimeMessage)
        Dim logins As New List(Of String)
        Dim services As New SmtpServer.ComponentModel.ServiceProvider()
        ' Every login is accepted and recorded as user:password, which lets the test see the
        ' password the service actually sent.
        services.Add(New DelegatingUserAuthenticator(Function(user, password)
                                                         logins.Add($"{user}:{password}")
                                                         Return True
                                                     End Function))
        services.Add(New ReceivedMessages(received))
        ' AllowUnsecureAuthentication lets the client log in over loopback without TLS.
        Dim server As New SmtpServer.SmtpServer(
            New SmtpServerOptionsBuilder().ServerName("localhost").
                Endpoint(Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, port)).AllowUnsecureAuthentication(True)).Build(),
            services)
        Dim listening = server.StartAsync(CancellationToken.None)

        ' The memory limit of -1 forces an alert to mail. EncPassword carries the encrypted form
        ' of S3cret!, so the login recorded above proves that the service decrypted it.
        Dim log = RunOneCycle("Mail", "MonitorSettings:MaxSpoolerMemoryMb=-1", "MailSettings:Active=true",
                              "MailSettings:Host=127.0.0.1", $"MailSettings:Port={port}", "MailSettings:User=monitor",
                              $"MailSettings:EncPassword={CryptoHelper.Encrypt("S3cret!")}")
        ' Waiting on the StartAsync task after Shutdown makes sure the server has stopped before
        ' the lists it fills are read.
        server.Shutdown()
        listening.Wait()

        Assert.Contains("Mail envoyé avec succès.", log)
        ' There must be exactly one login, and it must carry the decrypted password.
        Assert.Equal({"monitor:S3cret!"}, logins)
        ' Single throws unless exactly one message arrived.
        Assert.Equal("Alerte Spouleur", received.Single().Subject)
        Assert.Contains("Mémoire : 0 MB", received.Single().TextBody)
    End Sub

    ''' <summary>
    ''' Port 0 asks the system for any free port. The listener is stopped at once so that the SMTP
    ''' server can bind that port.
    ''' </summary>
    Private Shared Function GetFreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Class ReceivedMessages
        Inherits SmtpServer.Storage.MessageStore

        Private ReadOnly _received As List(Of MimeKit.MimeMessage)

        Public Sub New(received As List(Of MimeKit.MimeMessage))
            _received = received
        End Sub

        Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction,
                                            buffer As Buffers.ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpServer.Protocol.SmtpResponse)
            ' The buffered message is copied into an array and parsed with MimeKit, and the answer
            ' is Ok, so the service sees the send succeed.
            _received.Add(MimeKit.MimeMessage.Load(New MemoryStream(Buffers.BuffersExtensions.ToArray(buffer))))
            Return Task.FromResult(SmtpServer.Protocol.SmtpResponse.Ok)
        End Function

    End Class

End Class
