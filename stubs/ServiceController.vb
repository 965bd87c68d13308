' Stand-in for Windows' service control (System.ServiceProcess.ServiceController), which Mono does
' not implement; compiled into AutoUpdate only when the build is not on Windows. There are no
' services here: one starts Running, or Stopped if named in STOPPED_SERVICES (split by spaces), and
' Stop and Start set it and print a line. As on Windows, Status is kept until Refresh.
Namespace ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly Name As String
        Private State As ServiceControllerStatus = ServiceControllerStatus.Running
        Private ReadStatus As ServiceControllerStatus?

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            If (Environment.GetEnvironmentVariable("STOPPED_SERVICES") & "").Split(" "c).Contains(Name) Then State = ServiceControllerStatus.Stopped
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If ReadStatus Is Nothing Then ReadStatus = State
                Return ReadStatus.Value
            End Get
        End Property

        Public Sub Refresh()
            ReadStatus = Nothing
        End Sub

        Public Sub [Stop]()
            State = ServiceControllerStatus.Stopped
            Console.WriteLine("Stopped " & Name)
        End Sub

        Public Sub Start()
            State = ServiceControllerStatus.Running
            Console.WriteLine("Started " & Name)
        End Sub
    End Class
End Namespace
