' Runs the hosted background loop that checks the print spooler every CheckIntervalMinutes and
' reacts to what it finds. Each cycle calls CheckSpooler, which either restarts a stopped spooler
' or runs the queue, stale-job, memory and event-log checks in turn, purging or deleting jobs
' along the way. Findings are collected into one text body. When any check sets the alert flag,
' the body is mailed if mail is active and then written to the log. Settings are read through
' CurrentValue on each use, so edits to the reloaded configuration apply on the next cycle.
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Options
Imports PrintMonitorShared

Public Class PrintMonitorWorker
    Inherits BackgroundService

    Private ReadOnly _settings As IOptionsMonitor(Of MonitorSettings)
    Private ReadOnly _mailSettings As IOptionsMonitor(Of MailSettings)

    Private ReadOnly _eventAnalyzer As EventAnalyzer

    Private ReadOnly _printerAnalyzer As PrinterAnalyzer
    Private ReadOnly _queueMonitor As QueueMonitor
    Private ReadOnly _queueCleaner As QueueCleaner
    Private ReadOnly _logger As Logger

    Public Sub New(
                  settings As IOptionsMonitor(Of MonitorSettings),
                  mailSettings As IOptionsMonitor(Of MailSettings),
                  eventAnalyzer As EventAnalyzer,
                  printerAnalyzer As PrinterAnalyzer,
                  queueMonitor As QueueMonitor,
                  queueCleaner As QueueCleaner,
                  logger As Logger)

        _settings = settings
        _mailSettings = mailSettings

        _eventAnalyzer = eventAnalyzer

        _printerAnalyzer = printerAnalyzer
        _queueMonitor = queueMonitor
        _queueCleaner = queueCleaner
        _logger = logger

    End Sub

    Private Sub CheckSpooler()

        ' Decides whether the body is mailed and logged at the end. Text added without setting it,
        ' such as the suspect printer section, is dropped when no other check fires.
        Dim alert As Boolean = False
        Dim MessageMailBody As String = ""

        ' Vérification du service Spouleur
        If Not SpoolerManager.IsRunning() Then
            ' With the spooler down, only a restart is attempted this cycle. The queue, memory and
            ' event checks wait for the next cycle.
            alert = True
            _logger.Write("Spooler arrêté")
            MessageMailBody &= "Spooler arrêté" & Environment.NewLine
            Try
                SpoolerManager.Restart()

                _logger.Write("Spooler redémarré")
                MessageMailBody &= "Spooler redémarré" & Environment.NewLine

            Catch ex As Exception
                ' A failed restart is logged separately. The alert body then reports only the
                ' stop.
                _logger.Write(ex.ToString())
            End Try
        Else
            ' Imprimantes bloquées
            Dim BlockedPrinters = _printerAnalyzer.GetBlockedPrinters()
            ' A printer with jobs raises no alert by itself: it is named when another check raises one.
            If BlockedPrinters.Count > 0 Then
                ' Only the printer with the most queued jobs is reported: counts 3, 8 and 1 name
                ' the one with 8.
                Dim mostActive = BlockedPrinters.OrderByDescending(Function(x) x.JobCount).First()
                MessageMailBody &= Environment.NewLine
                MessageMailBody &= $"Imprimante suspecte : {mostActive.PrinterName}" & Environment.NewLine
                MessageMailBody &= $"Pilote suspect : {mostActive.DriverName}" & Environment.NewLine
                MessageMailBody &= $"Nombre de jobs : {mostActive.JobCount}" & Environment.NewLine
                If mostActive.Owners.Count > 0 Then
                    MessageMailBody &= "Utilisateurs :" & Environment.NewLine
                    For Each owner In mostActive.Owners
                        MessageMailBody &= $" - {owner}" & Environment.NewLine
                    Next
                End If
            End If
            ' Queue très grande
            Dim jobs = _queueMonitor.JobCount()
            ' The comparison is strict: with MaxJobs 50, 51 jobs trigger a purge and 50 do not. A
            ' failed purge is logged, but the alert stays set.
            If jobs > _settings.CurrentValue.MaxJobs Then
                alert = True
                MessageMailBody &= $"Nombre de jobs : {jobs}" & Environment.NewLine

                Try
                    _queueCleaner.Purge()
                Catch ex As Exception
                    _logger.Write($"Erreur purge : {ex}")
                End Try
            End If
            ' Jobs bloqués
            Dim blocked = _queueMonitor.GetJobs().
                          Where(Function(j) j.Submitted <> Date.MinValue).
                          Where(Function(j) DateTime.Now.Subtract(j.Submitted).TotalMinutes > _settings.CurrentValue.JobTimeoutMinutes).ToList()


            ' A job counts as stale when it is older than JobTimeoutMinutes. With 30, a job
            ' submitted 45 minutes ago qualifies and one 20 minutes old does not. GetJobs runs
            ' after any purge, so this list holds only jobs still queued.
            If blocked.Count > 0 Then
                alert = True
                MessageMailBody &= Environment.NewLine
                MessageMailBody &= $"Jobs bloqués : {blocked.Count}" & Environment.NewLine

                For Each job In blocked

                    Dim duration = DateTime.Now.Subtract(job.Submitted)

                    MessageMailBody &= Environment.NewLine
                    MessageMailBody &= $"Document bloqué : {job.DocumentName}" & Environment.NewLine
                    MessageMailBody &= $"Document Id : {job.JobId}" & Environment.NewLine
                    MessageMailBody &= $"Utilisateur : {job.Owner}" & Environment.NewLine
                    MessageMailBody &= $"Ancienneté : {duration.TotalMinutes:N0} minutes" & Environment.NewLine

                    ' Each job is deleted after its details are added. DeleteJob logs its own
                    ' failures, so the loop goes on.
                    _queueCleaner.DeleteJob(job.JobId)

                Next

            End If

            ' Mémoire anormale

            Dim memory = MemoryMonitor.GetMemoryMB()
            ' The limit is in MB. GetMemoryMB gives 0 without a spooler process, so a positive
            ' limit is not exceeded then.
            If memory > _settings.CurrentValue.MaxSpoolerMemoryMb Then
                alert = True
                MessageMailBody &= $"Mémoire : {memory:N0} MB" & Environment.NewLine
            End If

            ' Logs event viewer

            Dim errors = _eventAnalyzer.GetRecentErrors(_settings.CurrentValue.CheckIntervalMinutes)
            ' The lookback equals the loop interval, so each cycle covers roughly the time since
            ' the previous check. Only the first 10 errors go into the body.
            If errors.Count > 0 Then
                alert = True
                MessageMailBody &= Environment.NewLine
                MessageMailBody &= "Evénements récents :" & Environment.NewLine
                For Each err In errors.Take(10)
                    MessageMailBody &= err & Environment.NewLine
                Next
            End If

        End If


        If alert Then

            If _mailSettings.CurrentValue.Active Then

                ' The mail carries the body as built so far. The send result is appended
                ' afterwards, so it appears only in the log entry.
                If MailSender.Send(_mailSettings.CurrentValue, "Alerte Spouleur", MessageMailBody) Then
                    MessageMailBody &= "Mail envoyé avec succès." & Environment.NewLine
                Else
                    MessageMailBody &= "Erreur envoi mail." & Environment.NewLine
                End If

            End If

            ' The full body is logged whether mail is active or not.
            _logger.Write(MessageMailBody)

        End If

    End Sub

    Protected Overrides Async Function ExecuteAsync(stoppingToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task

        While Not stoppingToken.IsCancellationRequested

            ' Exceptions from a cycle are logged and swallowed, so one failing check does not end
            ' the service loop.
            Try

                CheckSpooler()

            Catch ex As Exception
                _logger.Write(ex.ToString())
            End Try

            ' The interval is reread on every iteration. Passing stoppingToken lets a stop request
            ' cancel the wait, which ends the method with a cancellation exception.
            Await Task.Delay(TimeSpan.FromMinutes(_settings.CurrentValue.CheckIntervalMinutes), stoppingToken)

        End While

    End Function

End Class
