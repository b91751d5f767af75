' Reports whether the Windows Spooler service is currently in the Running state.
Imports System.ServiceProcess

Public Class SpoolerMonitor

    Public Function IsRunning() As Boolean

        Using sc As New ServiceController("Spooler")
            Return (sc.Status = ServiceControllerStatus.Running)
        End Using

    End Function

End Class
