' Stand-in for Windows: the service manager, over "Services" in windows-host.json.
Imports System.Threading

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable

        Private ReadOnly _name As String

        Public Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return [Enum].Parse(Of ServiceControllerStatus)(HostState.Load()("Services")(_name).GetValue(Of String)())
            End Get
        End Property

        Public Sub [Stop]()
            SetStatus(ServiceControllerStatus.Stopped)
        End Sub

        Public Sub Start()
            SetStatus(ServiceControllerStatus.Running)
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus)
            While Status <> desiredStatus
                Thread.Sleep(250)
            End While
        End Sub

        ''' <summary>
        ''' Start and Stop set the final status at once here, whereas Windows can return while the
        ''' service is still pending.
        ''' </summary>
        Private Sub SetStatus(status As ServiceControllerStatus)
            Dim state = HostState.Load()
            state("Services")(_name) = status.ToString()
            HostState.Save(state)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
