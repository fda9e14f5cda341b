' Stand-in for the Windows service control manager (System.ServiceProcess.ServiceController),
' compiled into STL_WinSvcCtl in place of System.ServiceProcess.dll when not on Windows: Mono's
' ServiceController throws NotImplementedException on Linux. The service is installed when <name>.exe
' stands in the folder of this assembly, and runs under mono-service from there, with its lock file
' <name>.lock beside it; it is Running while that file names a live process, and StartPending while
' the mono-service that Start began runs without one; Status throws when <name>.exe is missing. Stop
' sends SIGTERM, and mono-service calls OnStop.
Imports System.IO

Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController

        Private ReadOnly _Nom As String
        Private ReadOnly _Dir As String = Path.GetDirectoryName(GetType(ServiceController).Assembly.Location)
        Private _St As ServiceControllerStatus?
        Private _Prc As Process

        Public Sub New(ByVal name As String)
            _Nom = name
        End Sub

        Private ReadOnly Property LockFile As String
            Get
                Return Path.Combine(_Dir, _Nom & ".lock")
            End Get
        End Property

        ' The status is read once and kept until Refresh, as the service control manager's is.
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not File.Exists(Path.Combine(_Dir, _Nom & ".exe")) Then Throw New InvalidOperationException(String.Format("Service {0} was not found.", _Nom))
                If Not _St.HasValue Then _St = If(Pid() > 0, ServiceControllerStatus.Running, If(_Prc IsNot Nothing AndAlso Not _Prc.HasExited, ServiceControllerStatus.StartPending, ServiceControllerStatus.Stopped))
                Return _St.Value
            End Get
        End Property

        Public Sub Refresh()
            _St = Nothing
        End Sub

        Public Sub Start()
            ' mono-service does not start while a lock file stands, even one left by a dead process.
            If Pid() = 0 Then File.Delete(LockFile)
            ' mono-service.exe runs in the foreground, so its process is the service's. The mono-service
            ' script is not used: it splits paths with spaces.
            Dim Psi As New ProcessStartInfo("mono", String.Format("""{0}"" -l:""{1}"" ""{2}""", Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "mono-service.exe"), LockFile, Path.Combine(_Dir, _Nom & ".exe")))
            Psi.UseShellExecute = False
            _Prc = Process.Start(Psi)
        End Sub

        ' As the service control manager does, a service that is not running can't be stopped.
        Public Sub [Stop]()
            Dim Nro As Integer = Pid()
            If Nro = 0 Then Throw New InvalidOperationException(String.Format("Service {0} is not running.", _Nom))
            Process.Start("kill", "-TERM " & Nro).WaitForExit()
        End Sub

        ' The process that the lock file names, or 0 when there is none alive.
        Private Function Pid() As Integer
            Dim Nro As Integer
            If Not File.Exists(LockFile) OrElse Not Integer.TryParse(File.ReadAllText(LockFile).Trim(), Nro) Then Return 0
            Try
                Process.GetProcessById(Nro).Dispose()
                Return Nro
            Catch ex As ArgumentException
                Return 0
            End Try
        End Function

    End Class

End Namespace
