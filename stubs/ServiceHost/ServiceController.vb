' Stand-in for System.ServiceProcess.ServiceController over the mono-service processes (see
' ServiceHostProcess.vb).
Imports ServiceHost

Namespace System.ServiceProcess

  Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
  End Enum

  Public Class ServiceController
    Implements IDisposable

    Private _Service As ServiceHostProcess

    Public Sub New(name As String)
      Me.ServiceName = name
    End Sub

    Public ReadOnly Property ServiceName As String

    Private ReadOnly Property Service As ServiceHostProcess
      Get
        If _Service Is Nothing Then _Service = ServiceHostProcess.Find(Me.ServiceName)
        If _Service Is Nothing Then Throw New InvalidOperationException("Service " & Me.ServiceName & " was not found on computer '.'.")
        Return _Service
      End Get
    End Property

    Public Sub Refresh()
      _Service = Nothing
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
      Get
        Return If(Me.Service.Refresh(), ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
      End Get
    End Property

    Public ReadOnly Property CanStop As Boolean
      Get
        Return Me.Status = ServiceControllerStatus.Running
      End Get
    End Property

    Public Sub [Stop]()
      If Me.Service.Refresh() Then Me.Service.SendStop()
    End Sub

    Public Sub Start()
      If Me.Service.Refresh() Then Throw New InvalidOperationException("Cannot start service " & Me.ServiceName & " on computer '.': it is running.")
      Me.Service.Launch()
    End Sub

    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus)
      WaitForStatus(desiredStatus, TimeSpan.MaxValue)
    End Sub

    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
      Dim lWatch = Diagnostics.Stopwatch.StartNew()
      Do Until Me.Status = desiredStatus
        If timeout <> TimeSpan.MaxValue AndAlso lWatch.Elapsed > timeout Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
        Threading.Thread.Sleep(250)
      Loop
    End Sub

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

End Namespace
