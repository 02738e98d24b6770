Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

' The ports are fixed, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' SelsaVia started by its own OnStart, as ServiceBase calls it, with a config.xml and a web folder of the test's own;
''' xunit's Dispose after each test calls OnStop, unless the test has stopped it itself.
''' </summary>
Public MustInherit Class RunningService
    Inherits web_server_service.SelsaVia

    Public Const WebPort As Integer = 8090
    Public Const ManagerPort As Integer = 8777
    Public ReadOnly WebFolder As String = Path.Combine(Path.GetTempPath(), "selsavia-tests")
    Protected Stopped As Boolean

    Public Sub New()
        Directory.CreateDirectory(WebFolder)
        XMLFileName = Path.Combine(WebFolder, "config.xml")
        File.WriteAllText(XMLFileName, "<webserver><portnumber>" & WebPort & "</portnumber><dir>" & WebFolder & "</dir></webserver>")
        OnStart(Nothing)
        Assert.True(WaitFor(Function() Opens(WebPort) And Opens(ManagerPort)))
    End Sub

    Protected Sub StopService()
        OnStop()
        Stopped = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing And Not Stopped Then StopService()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Module Wire
    Public ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")

    ''' <summary>Sends one request over TCP and reads the reply until the server closes the connection.</summary>
    Public Function Send(ByVal port As Integer, ByVal request As String, Optional ByVal host As String = "127.0.0.1") As String
        Return ShiftJis.GetString(SendBytes(port, ShiftJis.GetBytes(request), host))
    End Function

    Public Function SendBytes(ByVal port As Integer, ByVal request() As Byte, Optional ByVal host As String = "127.0.0.1") As Byte()
        Using client As New TcpClient(host, port), reply As New MemoryStream
            client.GetStream().Write(request, 0, request.Length)
            client.GetStream().CopyTo(reply)
            Return reply.ToArray()
        End Using
    End Function

    ''' <summary>This machine's own address on its network, for a client that is not on the loopback.</summary>
    Public Function NetworkAddress() As String
        Return NetworkInterface.GetAllNetworkInterfaces().SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).
            First(Function(a) a.Address.AddressFamily = AddressFamily.InterNetwork And Not IPAddress.IsLoopback(a.Address)).Address.ToString()
    End Function

    Public Function Opens(ByVal port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Tries the condition for up to 30 seconds; an exception counts as not yet.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 150
            Try
                If condition() Then Return True
            Catch ex As Exception
            End Try
            Thread.Sleep(200)
        Next
        Return False
    End Function

    ''' <summary>Runs a program to its end, in the given folder, and returns what it printed.</summary>
    Public Function Run(ByVal program As String, ByVal arguments As String, Optional ByVal folder As String = "") As String
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        Using proc As Process = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        End Using
    End Function
End Module
