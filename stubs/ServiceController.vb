' Stand-in for Windows' service control (System.ServiceProcess.ServiceController), which Mono does
' not implement; compiled into AutoUpdate only when the build is not on Windows. There are no
' services here: a controller starts Running, and Stop and Start set its status and print a line.
Namespace ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Public Status As ServiceControllerStatus = ServiceControllerStatus.Running
        Private ReadOnly Name As String

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Public Sub [Stop]()
            Status = ServiceControllerStatus.Stopped
            Console.WriteLine("Stopped " & Name)
        End Sub

        Public Sub Start()
            Status = ServiceControllerStatus.Running
            Console.WriteLine("Started " & Name)
        End Sub
    End Class
End Namespace
