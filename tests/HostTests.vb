Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The programs as their hosts here run them: the window and mono-service, installutil, and ASP.NET.</summary>
Public Class HostTests
    ''' <summary>
    ''' Output is the test binaries' folder, which must also hold web_server_service.exe and the
    ''' config.xml it reads. Root climbs four folders from there to the folder holding stubs and
    ''' 002_webserverservice.
    ''' </summary>
    Private Shared ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Output, "../../../.."))

    <Fact>
    Public Sub WindowShowsTheStateAndStartsAndStopsTheService()
        ' ServiceController.Start reads the exe path from the environment variable named after the
        ' service, so this must be set before the button is clicked.
        Environment.SetEnvironmentVariable("SelsaVia", Path.Combine(Output, "web_server_service.exe"))
        Using window As New web_service_tool.Form1
            window.Show()
            ' The window starts in the stopped state only when no lock file is left in the temp
            ' folder from an earlier run.
            Assert.Equal("SelsaVia サービスは停止しています", window.Controls("lblMsg").Text)
            Assert.True(window.Controls("btnStart").Enabled)
            Assert.False(window.Controls("btnStop").Enabled)
            CType(window.Controls("btnStart"), Button).PerformClick()
            Assert.Equal("SelsaVia サービスを開始しました", window.Controls("lblMsg").Text)
        End Using
        ' config.xml beside the exe has port 8080 and an empty dir: the exe's folder is served.
        Dim page As String = Nothing
        ' Port 8080 may take a while to open, so WaitFor retries and treats refused connections as
        ' not yet; the lambda keeps the last reply in page for the checks below.
        Assert.True(WaitFor(Function()
                                page = Send(8080, "GET /default.aspx HTTP/1.0" & vbCrLf & vbCrLf)
                                Return page.StartsWith("HTTP/1.0 200 OK")
                            End Function))
        Assert.DoesNotContain("<%@ Page", page)
        Assert.Contains("<title>This is ASP.NET</title>", page)
        ' A new window reads Status afresh from the lock file mono-service now keeps, so it must
        ' show the running state.
        Using window As New web_service_tool.Form1
            window.Show()
            Assert.Equal("SelsaVia サービスは開始しています", window.Controls("lblMsg").Text)
            Assert.False(window.Controls("btnStart").Enabled)
            CType(window.Controls("btnStop"), Button).PerformClick()
            Assert.Equal("SelsaVia サービスを停止しました", window.Controls("lblMsg").Text)
        End Using
        ' The lock file goes away only after the killed process exits, so its removal is waited
        ' for before the port is checked.
        Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(Path.GetTempPath(), "SelsaVia.lock"))))
        Assert.False(Opens(8080))
    End Sub

    <Fact>
    Public Sub InstallUtilRunsProjectInstaller()
        ' Running in Output lets the relative exe name resolve; the log is what installutil
        ' printed to standard output.
        Dim log As String = Run("mono", "/usr/lib/mono/4.5/installutil.exe web_server_service.exe", Output)
        Assert.Contains("OnAfterInstall", log)
        Assert.Contains("OnCommitted", log)
    End Sub

    <Fact>
    Public Sub AspxPageGreetsThePostedName()
        Dim stubs As String = Path.Combine(Root, "stubs")
        Dim fastCgi As New ProcessStartInfo("fastcgi-mono-server4", "/applications=/:" & Path.Combine(Root, "002_webserverservice/src") & " /socket=tcp:127.0.0.1:9000") With {.UseShellExecute = False}
        ' Putting the stubs folder first on PATH makes programs launched by the application
        ' resolve there before the system's own.
        fastCgi.EnvironmentVariables("PATH") = stubs & ":" & Environment.GetEnvironmentVariable("PATH")
        Dim nginx As String = "-p /tmp -c " & Path.Combine(stubs, "nginx.conf")
        Using server As Process = Process.Start(fastCgi)
            Run("nginx", nginx)
            Try
                ' Content-Length 19 is the body's length: "input1=Taro" is 11, "&" is 1 and
                ' "mode=ok" is 7, so any change to the body must update it.
                Dim post As String = "POST /default.aspx HTTP/1.0" & vbCrLf & "Content-Type: application/x-www-form-urlencoded" & vbCrLf &
                                     "Content-Length: 19" & vbCrLf & vbCrLf & "input1=Taro&mode=ok"
                Assert.True(WaitFor(Function() Send(8088, post).Contains("Hello, Taro")))
                Dim page As String = Send(8088, "GET /default.aspx HTTP/1.0" & vbCrLf & vbCrLf)
                Assert.Contains(vbCrLf & vbCrLf & "hi", page)
                Assert.DoesNotContain("Hello,", page)
            Finally
                Run("nginx", nginx & " -s stop")
                server.Kill()
            End Try
        End Using
    End Sub
End Class
