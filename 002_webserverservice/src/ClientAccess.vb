'ClientAccessメソッド(Namespace内、SelsaVia.vb)で生成されたスレッドは、このSUBルーチンを呼び出す
Imports System.Threading
Imports System.net.Sockets
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Data.OleDb

Public Class ClientAccess

    ''' <summary>
    ''' Connection accepted by a SelsaVia listener loop and handed in through the constructor;
    ''' DataReadWrite closes it after one request, so each instance serves exactly one request.
    ''' </summary>
    Public CliSock As TcpClient 'クライアント接続
    ''' <summary>
    ''' Set by CAStart. The owning listener loop checks this thread's IsAlive to drop finished
    ''' handlers from its list.
    ''' </summary>
    Public ClientThread As Thread '生成されるスレッド
    Public nStream As NetworkStream 'ネットワークストリーム
    ''' <summary>
    ''' Holds the whole decoded request: request line, headers and any body. It also holds the NUL
    ''' characters from the unfilled part of the receive buffer. FormRequest and CookieRequest
    ''' search this text directly.
    ''' </summary>
    Private CstrBuf As String
    Private CstrWebAppName As String
    Private CstrWebAppResult As String
    ''' <summary>
    ''' Query text after the "?" of the request target, without the "?" itself. It is empty when
    ''' there is no query. UrlRequest reads parameters from it.
    ''' </summary>
    Private CstrURLstring As String
    ''' <summary>
    ''' Response body under construction. WebAppExec rewrites it in place, and Add_Header then puts
    ''' the headers in front of it.
    ''' </summary>
    Private CstrSendData As String
    ''' <summary>
    ''' Owning service object. It supplies ServiceDir, the CPARAM line ending, the config file name,
    ''' the connection string and the start/stop calls.
    ''' </summary>
    Private objMain As SelsaVia
    ''' <summary>
    ''' Collected by CookieResponse as name=value pairs joined with "&amp;". Add_Header sends it as
    ''' a single Set-Cookie header.
    ''' </summary>
    Private cookie_header As String

    ''' <summary>
    ''' 非同期通信用の引数処理
    '''
    ''' </summary>
    ''' <param name="ClientSocket"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ClientSocket As TcpClient, ByRef obj As Object)
        CliSock = ClientSocket
        ' obj must be a SelsaVia instance, otherwise CType throws InvalidCastException here.
        objMain = CType(obj, SelsaVia)
    End Sub

    ''' <summary>
    ''' スレッドスタート
    '''
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CAStart()
        ' The new thread runs DataReadWrite, so the listener loop is free to accept the next
        ' connection right away.
        ClientThread = New Thread(AddressOf DataReadWrite)
        ClientThread.Start()
    End Sub

    ''' <summary>
    ''' データの読み込みと出力メソッド
    '''
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataReadWrite()
        Dim strCmdName As String 'コマンドタグ文字eg:GET
        Dim strURI As String
        Dim iStartPos As Integer
        Dim iStPos2 As Integer
        Dim iParamStPos As Integer


        Dim strBinRead As BinaryReader
        Dim bytBinRead() As Byte

        Dim strReadData As String
        Dim strExtName As String


        ' The stream is taken before the Try so that nStream is set for the Close calls that
        ' always run after it.
        nStream = CliSock.GetStream()
        Try
            ' A VB array bound gives ReceiveBufferSize+1 elements, but Read fills at most
            ' ReceiveBufferSize of them. The last element therefore always stays zero and decodes
            ' as a NUL character, which FormRequest relies on as an end marker.
            Dim bytBuf(CliSock.ReceiveBufferSize) As Byte

            nStream.Read(bytBuf, 0, CliSock.ReceiveBufferSize)

            CstrBuf = Encoding.Default.GetString(bytBuf)


            '----リクエストヘッダからリクエストされたUriを得る
            strCmdName = UCase(Mid(CstrBuf, 1, InStr(CstrBuf, " ") - 1))
            ' The method is the text before the first space, uppercased, so "GET /a.html HTTP/1.0"
            ' gives "GET". With no space, Mid gets length -1 and throws; the Catch below swallows
            ' it and the connection is just closed.
            If strCmdName = "GET" Or strCmdName = "POST" Then
                iStartPos = InStr(CstrBuf, "/")
                ' The target runs from after the first "/" up to the next space. For "GET
                ' /docs/a.html?x=1 HTTP/1.0", iStartPos is 5 and the next space is at 21, so
                ' strURI is "docs/a.html?x=1", without its leading slash.
                strURI = Mid(CstrBuf, iStartPos + 1, InStr(iStartPos, CstrBuf, " ") - iStartPos - 1)

                ' パラメータ処理
                iParamStPos = InStr(strURI, "?")
                CstrURLstring = ""
                ' Splits at the first "?". "docs/a.html?x=1" gives CstrURLstring "x=1" and strURI
                ' "docs/a.html".
                If iParamStPos > 0 Then
                    CstrURLstring = Mid(strURI, iParamStPos + 1)
                    strURI = Mid(strURI, 1, iParamStPos - 1)
                End If
                '----

                strExtName = LCase(Mid(strURI, InStr(1, strURI, ".") + 1))


                ' ディレクトリ名を"\"で終わらせるための処理
                If Right(Trim(objMain.ServiceDir), 1) <> "\" Then
                    ' ServiceDir lives on the shared service object, and any request thread may
                    ' rewrite it here with a trailing backslash added.
                    objMain.ServiceDir = Trim(objMain.ServiceDir) & "\"
                End If
                '----

                Dim strFilePath As String = ResolveServedPath(Trim(objMain.ServiceDir), strURI)
                ' strFilePath comes from ResolveServedPath, which throws for a target outside the
                ' served directory. That ends the request with no reply.
                Dim strReader As StreamReader
                ' The extension is everything after the first "." in the URI, lowercased. "a.html"
                ' gives "html", but "a.b.css" gives "b.css" and falls to Case Else. With no dot,
                ' InStr returns 0 and the whole URI is used.
                Select Case strExtName
                    Case "htm", "html", "shtml", "asp", "aspx", "txt", "ini"
                        ' Text types are read as one string in the default code page so that
                        ' WebAppExec can substitute text in them.
                        strReader = New StreamReader(strFilePath, System.Text.Encoding.Default)
                        CstrSendData = strReader.ReadToEnd()
                        strReader.Close()
                        ' Cleared before any web app runs, so Set-Cookie reflects only
                        ' CookieResponse calls made during this request.
                        cookie_header = "" ' クッキーをもしあるならクリア
                        ' Only these three extensions have their <% ... %> blocks expanded. Other
                        ' text types are sent unchanged.
                        If strExtName = "shtml" Or strExtName = "asp" Or strExtName = "aspx" Then
                            WebAppExec() 'Webアプリがあれば実行
                        End If
                        CstrSendData = Add_Header(CstrSendData, strFilePath)
                        ' Body and headers are encoded with the same Encoding.Default used by
                        ' Add_Header for Content-Length, so the declared length matches the bytes
                        ' written.
                        bytBuf = Encoding.Default.GetBytes(CstrSendData)
                        nStream.Write(bytBuf, 0, bytBuf.Length)
                    Case Else

                        ' Every other extension is sent as raw bytes, with the MIME type chosen by
                        ' MimeMapping from the file name.
                        strBinRead = New BinaryReader(File.Open(strFilePath, FileMode.Open))

                        bytBinRead = strBinRead.ReadBytes(FileLen(strFilePath))
                        strBinRead.Close()
                        ' Status line, length, Connection: close and type, then two CPARAMs, which
                        ' give the blank line ending the header block before the raw bytes.
                        bytBuf = Encoding.Default.GetBytes("HTTP/1.0 200 OK" & objMain.CPARAM _
                        & "Content-Length: " & bytBinRead.Length & objMain.CPARAM _
                        & "Connection: close" & objMain.CPARAM _
                        & "Content-Type: " & MimeMapping.GetMimeMapping(strFilePath) & objMain.CPARAM & objMain.CPARAM)
                        nStream.Write(bytBuf, 0, bytBuf.Length)
                        nStream.Write(bytBinRead, 0, bytBinRead.Length)

                End Select
            Else
                ' SYSTEM_MESSAGE is the only other method handled; any other method gets no reply
                ' before the close below.
                Select Case strCmdName

                    Case "SYSTEM_MESSAGE"
                        ' 設定の書き換えと開始・停止は、このマシンのクライアントにだけ許す
                        If Not Net.IPAddress.IsLoopback(CType(CliSock.Client.RemoteEndPoint, Net.IPEndPoint).Address) Then Exit Select
                        iStartPos = InStr(CstrBuf, "/")
                        ' The subcommand lies between the first "/" and the next "/", so
                        ' "SYSTEM_MESSAGE /send/<webserver>..." gives "send". Without a second
                        ' "/", the length goes negative and Mid throws.
                        strURI = Mid(CstrBuf, iStartPos + 1, InStr(iStartPos + 1, CstrBuf, "/") - iStartPos - 1)

                        Select Case LCase(strURI)

                            Case "send"
                                iStPos2 = InStr(iStartPos + 1, CstrBuf, "/")
                                ' Everything after the second "/" is the payload, parsed by GetXml
                                ' as one XML document.
                                strReadData = Mid(CstrBuf, iStPos2 + 1)

                                'XMLの設定を書き込み
                                WriteXML("portnumber", CInt(GetXml(strReadData, "portnumber")))
                                ' An empty dir makes WriteXML return without touching the file.
                                WriteXML("dir", GetXml(strReadData, "dir"))

                                '結果を返す
                                bytBuf = Encoding.Default.GetBytes("XMLファイルを更新しました。")
                                nStream.Write(bytBuf, 0, bytBuf.Length)

                            Case "getinfo"
                                'Webサーバの設定を返す
                                strReadData = "<?xml version=""1.0""?><webserver>"

                                strReadData = strReadData & "<portnumber>" & objMain.PortNumber & "</portnumber>"
                                strReadData = strReadData & "<dir>" & objMain.ServiceDir & "</dir>"
                                ' ServerStatus is 1 after OnSStart and 0 after OnSStop. ServiceDir
                                ' may already carry the backslash added by an earlier request.
                                strReadData = strReadData & "<status>" & objMain.ServerStatus & "</status>"

                                strReadData = strReadData & "</webserver>"
                                bytBuf = Encoding.Default.GetBytes(strReadData)
                                nStream.Write(bytBuf, 0, bytBuf.Length)
                            Case "start"
                                ' OnSStart rereads the config file, so values saved by "send" take
                                ' effect on the next start.
                                If objMain.ServerStatus = 0 Then
                                    objMain.OnSStart()
                                    strReadData = "開始しました"
                                Else
                                    strReadData = "開始しています"
                                End If
                                bytBuf = Encoding.Default.GetBytes(strReadData)
                                nStream.Write(bytBuf, 0, bytBuf.Length)
                            Case "stop"
                                ' Stopping only when the status is 1 keeps OnSStop from working on
                                ' a listener that is already stopped.
                                If objMain.ServerStatus = 1 Then
                                    objMain.OnSStop()
                                    strReadData = "停止しました"
                                Else
                                    strReadData = "停止しています"
                                End If
                                bytBuf = Encoding.Default.GetBytes(strReadData)
                                nStream.Write(bytBuf, 0, bytBuf.Length)

                        End Select


                End Select


            End If

            '----

        Catch ex As Exception

        End Try
        ' The Catch swallows every exception, so these closes run for each request and each
        ' connection gets at most one response.
        nStream.Close()
        CliSock.Close()

    End Sub

    ''' <summary>
    ''' Normalises the base to end in a separator, combines the target with it, and requires the
    ''' full result to start with that base. Paths are compared case-insensitively. For base
    ''' C:\site\, "../x.txt" resolves to C:\x.txt and throws UnauthorizedAccessException. The
    ''' trailing separator stops C:\site2\x from matching C:\site.
    ''' </summary>
    Private Function ResolveServedPath(ByVal strBaseDir As String, ByVal strRelPath As String) As String
        Dim strBase As String = Path.GetFullPath(strBaseDir)
        If Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            strBase = strBase & Path.DirectorySeparatorChar
        End If
        Dim strFull As String = Path.GetFullPath(Path.Combine(strBase, strRelPath))
        If Not strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException()
        End If
        Return strFull
    End Function

    ''' <summary>
    ''' Date and Last-Modified use the "R" (RFC1123) format in UTC. Content-Length is the byte count
    ''' of strData in Encoding.Default, the encoding DataReadWrite uses to write it.
    ''' </summary>
    Private Function Add_Header(ByVal strData As String, ByVal strFilePath As String) As String
        Add_Header = "HTTP/1.0 200 OK" & objMain.CPARAM _
        & "Server: .NET Web Server" & objMain.CPARAM _
        & "Date: " & Format(DateTime.UtcNow, "R") & objMain.CPARAM _
        & "Last-Modified: " & Format(File.GetLastWriteTimeUtc(strFilePath), "R") & objMain.CPARAM _
        & "Content-Length: " & Encoding.Default.GetByteCount(strData) & objMain.CPARAM _
        & "Connection: close" & objMain.CPARAM _
        & "Content-Type: text/html; charset=shift_jis" & objMain.CPARAM
        ' Non-empty only when a web app called CookieResponse during this request.
        If cookie_header <> "" Then
            ' クッキー処理(ヘッダの追加) 04/12/03
            Add_Header = Add_Header & "Set-Cookie: " & cookie_header & objMain.CPARAM
        End If
        ' The extra CPARAM produces the blank line that ends the headers before the body.
        Add_Header = Add_Header & objMain.CPARAM & strData
    End Function

    ''' <summary>
    ''' Replaces each &lt;% name %&gt; block with SelectWebApp's result for the trimmed name. For
    ''' "A&lt;% webapp1 %&gt;B", iStartPos is 2 and iEndPos is 13, so the name is "webapp1" and the
    ''' text becomes "A" &amp; result &amp; "B". An unknown name yields "", so its block simply
    ''' disappears. An opening "&lt;%" with no "%&gt;" makes Mid throw.
    ''' </summary>
    Private Sub WebAppExec()
        Dim iStartPos As Integer
        Dim iEndPos As Integer

        iStartPos = InStr(CstrSendData, "<%")
        While iStartPos > 0
            iEndPos = InStr(iStartPos, CstrSendData, "%>")
            ' プロシージャ取り出し処理
            CstrWebAppName = Trim(Mid(CstrSendData, iStartPos + 2, iEndPos - iStartPos - 2))
            ' プロシージャ実行処理

            ' プロシージャ実行結果格納
            CstrWebAppResult = SelectWebApp(CstrWebAppName)
            ' 結果入れ替え

            CstrSendData = Mid(CstrSendData, 1, iStartPos - 1) & CstrWebAppResult & Mid(CstrSendData, InStr(iStartPos, CstrSendData, "%>") + 2)
            ' The search resumes at the start of the inserted result, so a "<%" inside that result
            ' is expanded too.
            iStartPos = InStr(iStartPos, CstrSendData, "<%")
        End While
    End Sub

    ''' <summary>
    ''' Finds the first "name=" in the query string and takes its value up to the next "&amp;" or
    ''' the end, URL-decoded as Shift_JIS. For "a=1&amp;table_name=Orders" and "table_name", iStPos
    ''' is 5, the value starts at 16, no "&amp;" follows, and the result is "Orders". The result is
    ''' "" when the name is absent.
    ''' </summary>
    Private Function UrlRequest(ByVal strSParam As String) As String
        Dim iStPos As Integer
        Dim iEdPos As Integer
        Dim strBuf As String

        iStPos = InStr(CstrURLstring, strSParam & "=")

        UrlRequest = ""

        If iStPos > 0 Then
            iEdPos = InStr(iStPos + strSParam.Length + 1, CstrURLstring, "&")
            If iEdPos > 0 Then
                strBuf = Mid(CstrURLstring, iStPos + strSParam.Length + 1, iEdPos - (iStPos + strSParam.Length + 1))
            Else
                strBuf = Mid(CstrURLstring, iStPos + strSParam.Length + 1)
            End If

            UrlRequest = System.Web.HttpUtility.UrlDecode(strBuf, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
        End If
    End Function

    ''' <summary>
    ''' Searches the whole request text, headers and body alike, so it finds form fields and Cookie
    ''' header values. A value ends at "&amp;", otherwise at the line ending, otherwise at the NUL
    ''' tail of the buffer. Because the buffer always ends with a zero byte, that last search finds
    ''' a NUL.
    ''' </summary>
    Private Function FormRequest(ByVal strSParam As String) As String
        Dim iStPos As Integer
        Dim iEdPos As Integer
        Dim strBuf As String

        iStPos = InStr(CstrBuf, strSParam & "=")

        FormRequest = ""

        If iStPos > 0 Then
            iEdPos = InStr(iStPos + strSParam.Length + 1, CstrBuf, "&")
            If iEdPos <= 0 Then
                iEdPos = InStr(iStPos + strSParam.Length + 1, CstrBuf, objMain.CPARAM)
            End If
            If iEdPos <= 0 Then iEdPos = InStr(iStPos + strSParam.Length + 1, CstrBuf, vbNullChar) '受信データの終わり
            strBuf = Mid(CstrBuf, iStPos + strSParam.Length + 1, iEdPos - (iStPos + strSParam.Length + 1))
            FormRequest = System.Web.HttpUtility.UrlDecode(strBuf, System.Text.Encoding.GetEncoding("SHIFT_JIS"))

        End If
    End Function

    ''' <summary>
    ''' Joins pairs with "&amp;". WebApp3 therefore yields "ck_name=こんにちは&amp;ck_name2=世界のみなさん" as
    ''' one Set-Cookie value.
    ''' </summary>
    Private Sub CookieResponse(ByVal cname As String, ByVal param As String)
        ' クッキーヘッダ文字列作成
        Dim strCKval As String
        ' 書き込み
        strCKval = cname & "=" & param
        If cookie_header <> "" Then
            cookie_header = cookie_header & "&"
        End If
        cookie_header = cookie_header & strCKval
    End Sub
    ''' <summary>
    ''' Reads a cookie through FormRequest, whose "&amp;" and line-ending terminators match the
    ''' format CookieResponse writes.
    ''' </summary>
    Private Function CookieRequest(ByVal cname As String) As String
        CookieRequest = FormRequest(cname)
    End Function

    ''' <summary>
    ''' With XmlResolver set to Nothing, LoadXml resolves no external resources. The result is the
    ''' first child value of the first element with that tag, or "". Malformed XML throws
    ''' XmlException.
    ''' </summary>
    Private Function GetXml(ByVal sXMLString As String, ByVal sTagName As String) As String

        Dim ADomTree As New XmlDocument

        Dim xmlNE As XmlNodeList

        ADomTree.XmlResolver = Nothing
        ADomTree.LoadXml(sXMLString)


        xmlNE = ADomTree.GetElementsByTagName(sTagName)

        GetXml = ""
        If xmlNE.Count > 0 Then
            If Not (xmlNE(0).FirstChild Is Nothing) Then
                GetXml = xmlNE(0).FirstChild.Value
            End If
        End If

    End Function

    Private Sub WriteXML(ByVal sTagName As String, ByVal sTagValue As String)
        If sTagName = "" Or sTagValue = "" Then Return

        Dim ADomTree As New XmlDocument
        Dim XMLelement As XmlElement
        Dim xmlNE As XmlNodeList


        ' Each call loads, changes and saves the whole config file, so "send" rewrites the file
        ' once per value.
        ADomTree.Load(objMain.XMLFileName)

        xmlNE = ADomTree.GetElementsByTagName(sTagName)

        Dim XMLText As XmlText

        ' An existing element has all its content replaced by one text node. Otherwise a new
        ' element is appended under the document root.
        If xmlNE.Count > 0 Then
            XMLelement = CType(xmlNE(0), XmlElement)
            XMLText = ADomTree.CreateTextNode(sTagValue)
            XMLelement.RemoveAll()
            XMLelement.AppendChild(XMLText)
        Else
            XMLelement = ADomTree.CreateElement(sTagName)
            XMLText = ADomTree.CreateTextNode(sTagValue)
            XMLelement.AppendChild(XMLText)
            Dim XMLRoot As XmlElement = ADomTree.DocumentElement
            XMLRoot.AppendChild(XMLelement)
        End If


        ADomTree.Save(objMain.XMLFileName)

    End Sub

    Private Sub PutLog(ByVal mess As String)

        ' イベントログに書き込む。
        objMain.EventLog.WriteEntry(mess, EventLogEntryType.Information)

    End Sub


    'Webアプリ判別
    Private Function SelectWebApp(ByVal sWebAppName As String) As String
        ' The comparison is case-insensitive, and WebAppExec has already trimmed the name.
        Select Case LCase(sWebAppName)
            Case "webapp1"
                Return WebApp1()
            Case "webapp2"
                Return WebApp2()
            Case "webapp3"
                Return WebApp3()
            Case "webapp4"
                Return WebApp4()
            Case Else
                Return ""
        End Select
    End Function

    Private Function WebApp1() As String
        ' Both form values are HTML-encoded before being inserted into the page.
        Return "<b>" & HttpUtility.HtmlEncode(FormRequest("param1")) & "<br>" & HttpUtility.HtmlEncode(FormRequest("param2")) & "</b>"
    End Function
    Private Function WebApp2() As String
        Dim dbProviderSelect As OleDbCommand
        Dim cnnProviderSelect As OleDbConnection
        Dim dbPDataAdapter As OleDbDataAdapter
        Dim iResRowsCount As Integer
        Dim iResColmnCount As Integer
        Dim strSQLSTmt As String
        Dim strResHTML As String

        ' WebApp2 (SELECT)
        ' パラメータチェック table_name
        ' 指定テーブルを全件表示


        strSQLSTmt = ""
        strResHTML = ""

        ' コネクションオブジェクト作成(SELECT)
        cnnProviderSelect = New OleDbConnection


        ' With no table_name in the query, the block is replaced by nothing.
        If UrlRequest("table_name") = "" Then
            Return ""
        End If
        ' The name is placed inside [ ] in the SQL, and a "]" would close that bracket, so such
        ' names are refused.
        If InStr(UrlRequest("table_name"), "]") > 0 Then
            Return ""
        End If

        ' Select コネクションオープン
        cnnProviderSelect.ConnectionString = objMain.GetConnStr()
        ' The connection is opened before the Try, and the Finally closes it once Fill has run.
        cnnProviderSelect.Open()
        ' コマンドオブジェクト作成
        strSQLSTmt = "SELECT * FROM [" & UrlRequest("table_name") & "]"
        dbProviderSelect = New OleDbCommand(strSQLSTmt, cnnProviderSelect)

        'データアダプターの作成(select)
        dbPDataAdapter = New OleDbDataAdapter
        dbPDataAdapter.SelectCommand = dbProviderSelect

        ' データセット作成
        Dim dstSelectData As New DataSet
        Dim tblDataBuf As DataTable

        'データセットにデータアダプターからセレクトしたデータをフィル
        Try
            dbPDataAdapter.Fill(dstSelectData, "WebAppDataTable")
        Finally
            cnnProviderSelect.Close()
        End Try
        tblDataBuf = dstSelectData.Tables("WebAppDataTable")

        'データの出力

        'レコード数ループ
        '   カラム数ループ
        For iResRowsCount = 0 To tblDataBuf.Rows.Count - 1

            For iResColmnCount = 0 To tblDataBuf.Columns.Count - 1
                ' Each column value is followed by ",", and each row ends with "<br>". A row (1,
                ' "A") gives "1,A,<br>".
                strResHTML = strResHTML & tblDataBuf.Rows(iResRowsCount).Item(iResColmnCount) & ","
            Next iResColmnCount
            strResHTML = strResHTML & "<br>"

        Next iResRowsCount

        Return strResHTML

    End Function
    Private Function WebApp3() As String
        Dim strHTML As String
        strHTML = ""
        ' Returns "" so the block vanishes from the page. The only effect is the Set-Cookie header
        ' built by Add_Header.
        CookieResponse("ck_name", "こんにちは")
        CookieResponse("ck_name2", "世界のみなさん")

        Return strHTML

    End Function
    Private Function WebApp4() As String
        ' クッキー呼び出し
        Return HttpUtility.HtmlEncode(CookieRequest("ck_name")) & "<br>" & HttpUtility.HtmlEncode(CookieRequest("ck_name2"))

    End Function
End Class
