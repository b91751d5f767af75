' Reads the current print queue through WMI, either as a plain count or as PrintJobInfo records
' that the worker uses to find stale jobs.
Imports System.Management
Imports PrintMonitorShared

Public Class QueueMonitor

    Private ReadOnly _logger As Logger

    Public Sub New(logger As Logger)
        _logger = logger
    End Sub

    Public Function JobCount() As Integer

        Using searchCount As New ManagementObjectSearcher("SELECT * FROM Win32_PrintJob"), jobs As ManagementObjectCollection = searchCount.Get()
            ' The count covers jobs on all printers together. It has no error handling, so WMI
            ' failures reach the caller.
            Return jobs.Count
        End Using

    End Function

    Public Function GetJobs() As List(Of PrintJobInfo)

        Dim result As New List(Of PrintJobInfo)

        Try

            Using search As New ManagementObjectSearcher("SELECT * FROM Win32_PrintJob"), jobs As ManagementObjectCollection = search.Get()

                For Each job As ManagementObject In jobs
                    result.Add(
                   New PrintJobInfo With {
                       .JobId = job("JobId"),
                       .PrinterName = job("Name").ToString().Split(","c)(0).Trim(),
                       .Owner = job("Owner").ToString(),
                       .DocumentName = job("Document").ToString(),
                       .Submitted = ManagementDateTimeConverter.ToDateTime(job("TimeSubmitted").ToString())
                   })

                    job.Dispose()
                Next

            End Using

        Catch ex As Exception
            ' Any failure stops the loop, and the jobs read before it are still returned.
            _logger.Write(ex.Message)
        End Try

        Return result

    End Function

End Class
