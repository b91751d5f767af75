Imports System.Management
Imports PrintMonitorShared

Public Class QueueMonitor

    Private ReadOnly _logger As Logger

    Public Sub New(logger As Logger)
        _logger = logger
    End Sub

    Public Function JobCount() As Integer

        Dim query As String

        query = "SELECT * FROM Win32_PrintJob"
        Dim searchCount As New ManagementObjectSearcher(query)

        ' Counts every job on every printer; WMI errors propagate to the caller.
        Return searchCount.Get().Count

    End Function

    Public Function GetJobs() As List(Of PrintJobInfo)

        Dim result As New List(Of PrintJobInfo)

        Try

            Dim search As New ManagementObjectSearcher("SELECT * FROM Win32_PrintJob")

            For Each job As ManagementObject In search.Get()
                ' TimeSubmitted is a DMTF datetime string, converted here to a local DateTime.
                Dim Submitted As DateTime = ManagementDateTimeConverter.ToDateTime(job("TimeSubmitted").ToString())

                result.Add(
               New PrintJobInfo With {
                   .JobId = job("JobId"),
                   .PrinterName = job("Name").ToString(),
                   .Owner = job("Owner").ToString(),
                   .DocumentName = job("Document").ToString(),
                   .Submitted = Submitted
               })

            Next

        Catch ex As Exception
            ' If reading fails partway, the jobs read before the error are still returned.
            _logger.Write(ex.Message)
        End Try

        Return result

    End Function

End Class
