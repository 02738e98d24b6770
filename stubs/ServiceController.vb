' Stand-in for Windows' service control manager, which Mono does not provide on Linux: the members Form1 calls,
' running the service under mono-service, its host here. The exe's path is taken from the environment variable
' named after the service; as the manager does, it starts the service in the system's folder (here "/"), not the exe's.
' The lock file that mono-service keeps tells whether it runs. Compiled only off Windows.
Imports System.IO
Imports System.ServiceProcess

Public Class ServiceController
    Private ReadOnly ServiceName As String
    Private ReadOnly LockFile As String

    Public Sub New(ByVal name As String)
        ServiceName = name
        LockFile = Path.Combine(Path.GetTempPath(), name & ".lock")
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            If File.Exists(LockFile) Then Return ServiceControllerStatus.Running
            Return ServiceControllerStatus.Stopped
        End Get
    End Property

    Public Sub Start()
        Dim exe As String = Environment.GetEnvironmentVariable(ServiceName)
        Process.Start("mono-service", "-l:""" & LockFile & """ -d:/ """ & exe & """").WaitForExit()
    End Sub

    Public Sub [Stop]()
        Process.Start("kill", File.ReadAllText(LockFile).Trim()).WaitForExit()
    End Sub
End Class
