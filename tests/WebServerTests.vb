Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' xunit makes a new instance for each test, so the RunningService constructor starts a fresh
''' service on 8090 and 8777 before every test and Dispose stops it afterwards.
''' </summary>
Public Class WebServerTests
    Inherits RunningService

    Private Shared ReadOnly EndOfHeader As String = vbCrLf & vbCrLf

    ''' <summary>
    ''' Pages are saved in Shift_JIS, the encoding Send also decodes replies with, so Japanese text
    ''' round-trips unchanged.
    ''' </summary>
    Private Sub Save(ByVal name As String, ByVal text As String)
        File.WriteAllText(Path.Combine(WebFolder, name), text, ShiftJis)
    End Sub

    Private Function GetPage(ByVal url As String) As String
        ' The request has no headers, and Send reads until the server closes the connection.
        Return Send(WebPort, "GET /" & url & " HTTP/1.0" & EndOfHeader)
    End Function

    <Fact>
    Public Sub TextPageComesBackWithHeaderAndMissingFileGetsNoReply()
        Save("hello.txt", "こんにちは")
        Dim reply As String = GetPage("hello.txt")
        Assert.StartsWith("HTTP/1.0 200 OK" & vbCrLf, reply)
        ' The length counts bytes, not characters: the five characters are two bytes each in
        ' Shift_JIS, giving 10.
        Assert.Contains("Content-Length: 10" & vbCrLf, reply)
        Assert.EndsWith(EndOfHeader & "こんにちは", reply)
        ' A missing file gets the connection closed with nothing sent, not an error page.
        Assert.Equal("", GetPage("missing.htm"))
        ' each finished request is let go of
        Assert.True(WaitFor(Function() GetPage("hello.txt") <> "" And ClientAccesses.Count <= 2))
    End Sub

    <Fact>
    Public Sub OtherFileComesBackAsItsBytesAfterAHeader()
        ' CR, LF, zero and high bytes would be altered by any text decoding or line handling, so
        ' the body is compared as bytes.
        Dim data As Byte() = {0, 1, 13, 10, 128, 255}
        File.WriteAllBytes(Path.Combine(WebFolder, "data.png"), data)
        Dim header As String = "HTTP/1.0 200 OK" & vbCrLf & "Content-Length: 6" & vbCrLf & "Connection: close" & vbCrLf & "Content-Type: image/png" & EndOfHeader
        Assert.Equal(ShiftJis.GetBytes(header).Concat(data), SendBytes(WebPort, ShiftJis.GetBytes("GET /data.png HTTP/1.0" & EndOfHeader)))
    End Sub

    <Fact>
    Public Sub WebApp1ShowsAPostedFormWithNothingAfterItAsText()
        Save("form.asp", "<% webapp1 %>")
        ' Content-Length 24 is "param1=<i>" (10) plus "&" (1) plus "param2=%82%B1" (13); the reply
        ' shows the value HTML-escaped and the percent-escaped bytes read as Shift_JIS.
        Dim reply As String = Send(WebPort, "POST /form.asp HTTP/1.0" & vbCrLf & "Content-Length: 24" & EndOfHeader & "param1=<i>&param2=%82%B1")
        Assert.EndsWith(EndOfHeader & "<b>&lt;i&gt;<br>こ</b>", reply)
    End Sub

    <Fact>
    Public Sub WebApp2ListsTheNamedTableAndNothingForABadName()
        Save("list.asp", "[<% webapp2 %>]")
        Assert.EndsWith(EndOfHeader & "[ALFKI,Alfreds Futterkiste,<br>ANATR,Ana Trujillo Emparedados,<br>TOKYO,東京商事,<br>]", GetPage("list.asp?table_name=Customers"))
        Assert.EndsWith(EndOfHeader & "[1,Chai,<br>2,Chang,<br>]", GetPage("list.asp?table_name=Products"))
        ' %5D is an encoded "]", so a table name containing it, like a missing name, yields an
        ' empty list.
        Assert.EndsWith(EndOfHeader & "[]", GetPage("list.asp?table_name=Customers%5D"))
        Assert.EndsWith(EndOfHeader & "[]", GetPage("list.asp"))
        ' An acceptable name for a table that is not there gets no reply at all, not an empty
        ' list.
        Assert.Equal("", GetPage("list.asp?table_name=Orders"))
        ' the database is closed after each page, found table or not
        Assert.DoesNotContain("Northwind.mdb", Wire.Run("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd"))
    End Sub

    <Fact>
    Public Sub WebApp3SetsCookiesThatWebApp4ShowsAndOtherTagsAreRemoved()
        Save("set.shtml", "<%@ Page Language=""vb"" %>a<% webapp3 %>b")
        Dim reply As String = GetPage("set.shtml")
        ' Both cookies come back in a single Set-Cookie header joined by "&", while the directive
        ' and tag are removed from the body.
        Assert.Contains(vbCrLf & "Set-Cookie: ck_name=こんにちは&ck_name2=世界のみなさん" & vbCrLf, reply)
        Assert.EndsWith(EndOfHeader & "ab", reply)
        Save("show.aspx", "<% webapp4 %>")
        ' The "<i>" sent inside the cookie comes back escaped, so cookie values are HTML-escaped
        ' before being shown.
        reply = Send(WebPort, "GET /show.aspx HTTP/1.0" & vbCrLf & "Cookie: ck_name=<i>こんにちは&ck_name2=世界のみなさん" & EndOfHeader)
        Assert.EndsWith(EndOfHeader & "&lt;i&gt;こんにちは<br>世界のみなさん", reply)
    End Sub

    <Fact>
    Public Sub GetInfoAndSendOnTheWebPort()
        Assert.Equal("<?xml version=""1.0""?><webserver><portnumber>8090</portnumber><dir>" & WebFolder & "</dir><status>1</status></webserver>",
                     Send(WebPort, "SYSTEM_MESSAGE /getinfo/ "))
        ' The new values are checked in the file on disk, not in the running server.
        Assert.Equal("XMLファイルを更新しました。", Send(WebPort, "SYSTEM_MESSAGE /send/<webserver><portnumber>8091</portnumber><dir>/srv/www</dir></webserver>"))
        Dim config As New XmlDocument
        config.Load(XMLFileName)
        Assert.Equal("8091", config.GetElementsByTagName("portnumber")(0).InnerText)
        Assert.Equal("/srv/www", config.GetElementsByTagName("dir")(0).InnerText)
    End Sub

    <Fact>
    Public Sub ManagerPortStopsAndStartsTheWebServerForThisMachineAlone()
        ' A stop from the machine's network address gets an empty reply and leaves the server
        ' running, as the following status 1 shows.
        Assert.Equal("", Send(ManagerPort, "SYSTEM_MESSAGE /stop/ ", NetworkAddress()))
        Assert.Contains("<status>1</status>", Send(ManagerPort, "SYSTEM_MESSAGE /getinfo/ "))
        ' Starting a running server, or stopping a stopped one, gets a different message than the
        ' real change does.
        Assert.Equal("開始しています", Send(ManagerPort, "SYSTEM_MESSAGE /start/ "))
        Assert.Equal("停止しました", Send(ManagerPort, "SYSTEM_MESSAGE /stop/ "))
        Assert.False(Opens(WebPort))
        Assert.Contains("<status>0</status>", Send(ManagerPort, "SYSTEM_MESSAGE /getinfo/ "))
        Assert.Equal("停止しています", Send(ManagerPort, "SYSTEM_MESSAGE /stop/ "))
        Assert.Equal("開始しました", Send(ManagerPort, "SYSTEM_MESSAGE /start/ "))
        Save("again.txt", "again")
        ' The restarted listener may need time to bind, so the page is retried.
        Assert.True(WaitFor(Function() GetPage("again.txt").EndsWith(EndOfHeader & "again")))
        Assert.Equal("停止しました", Send(ManagerPort, "SYSTEM_MESSAGE /stop/ "))
        ' StopService sets Stopped, so Dispose does not call OnStop a second time.
        StopService()
        Assert.False(Opens(ManagerPort))
    End Sub
End Class
