' Returns the first spoolsv process's working set in MB, for example 209715200 bytes gives 200, or
' 0 when none.
Imports System.Diagnostics

Public Class MemoryMonitor

    Public Shared Function GetMemoryMB() As Double

        Using proc = Process.GetProcessesByName("spoolsv").FirstOrDefault()

            If proc Is Nothing Then Return 0

            Return proc.WorkingSet64 / 1024 / 1024
        End Using
    End Function

End Class
