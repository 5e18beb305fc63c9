' Stand-in for Windows' Service Control Manager as Posservis.serviskontrolGEt asks it, through
' System.ServiceProcess.ServiceController: a service counts as Running while a process of this machine runs
' under the service's name, otherwise as Stopped; it can be stopped while it runs.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Inherits Global.System.ComponentModel.Component

        Public Property ServiceName As String = ""

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(Diagnostics.Process.GetProcessesByName(ServiceName).Length > 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        Public ReadOnly Property CanStop As Boolean
            Get
                Return Status = ServiceControllerStatus.Running
            End Get
        End Property

    End Class

End Namespace
