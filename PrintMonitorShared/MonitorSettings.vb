''' <summary>
''' Holds the check interval, job count, job timeout and spooler memory limits.
''' </summary>
Public Class MonitorSettings
    Public Property CheckIntervalMinutes As Integer
    Public Property MaxJobs As Integer
    Public Property JobTimeoutMinutes As Integer
    Public Property MaxSpoolerMemoryMb As Integer
End Class
