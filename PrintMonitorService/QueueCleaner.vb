' Removes print jobs either one by one through WMI or all at once by emptying the spool folder
' while the Spooler service is stopped.
Imports System.Management
Imports System.ServiceProcess
Imports System.IO

Public Class QueueCleaner

    Private ReadOnly _logger As Logger

    Const SpoolFolder As String = "C:\Windows\System32\spool\PRINTERS"

    Public Sub New(logger As Logger)
        _logger = logger
    End Sub

    Public Sub DeleteJob(jobId As Integer)

        Try

            Dim query = $"SELECT * FROM Win32_PrintJob WHERE JobId={jobId}"

            Using search As New ManagementObjectSearcher(query), jobs As ManagementObjectCollection = search.Get()
                For Each job As ManagementObject In jobs
                    _logger.Write($"JobId Trouvé : {jobId}")

                    ' Every job returned for the id is deleted. Errors end the loop and are
                    ' logged, not thrown.
                    job.Delete()

                    _logger.Write($"JobId supprimé : {jobId}")

                    job.Dispose()
                Next
            End Using


        Catch ex As Exception

            _logger.Write($"Erreur suppression job {jobId} : {ex.Message}")

        End Try

    End Sub

    Public Sub Purge()

        Using svc As New ServiceController("Spooler")

            ' The spooler must be stopped first so its files are released. A service that is
            ' already stopped is left as is before the deletion.
            If svc.Status = ServiceControllerStatus.Running Then
                svc.Stop()
                svc.WaitForStatus(ServiceControllerStatus.Stopped)
            End If

            ' Exceptions from stopping, listing or restarting propagate to the caller. Only
            ' failures on individual files are swallowed.
            For Each spoolFile In Directory.GetFiles(SpoolFolder)

                Try
                    File.Delete(spoolFile)
                Catch
                    ' ignore files in use
                End Try

            Next

            svc.Start()
            svc.WaitForStatus(ServiceControllerStatus.Running)

        End Using

    End Sub


End Class
