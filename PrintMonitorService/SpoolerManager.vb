' Wraps the Windows Spooler service: reports whether it is running and restarts it, waiting for
' each state change to complete.
Imports System.ServiceProcess

Public Class SpoolerManager

    Public Shared Function IsRunning() As Boolean

        Using sc As New ServiceController("Spooler")

            Return (sc.Status = ServiceControllerStatus.Running)

        End Using

    End Function

    Public Shared Sub Restart()

        Using sc As New ServiceController("Spooler")

            ' Stop is issued only when the service is running. Otherwise it goes straight to
            ' Start.
            If sc.Status = ServiceControllerStatus.Running Then

                sc.Stop()
                sc.WaitForStatus(ServiceControllerStatus.Stopped)

            End If

            sc.Start()
            sc.WaitForStatus(ServiceControllerStatus.Running)

        End Using

    End Sub

End Class
