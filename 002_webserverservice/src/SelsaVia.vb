Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections
Imports System.Data.OleDb
Imports System.Xml
Imports System.Web

''' <summary>
''' Registers the service "SelsaVia" to run as LocalSystem with automatic start. RunInstaller(True)
''' makes this installer visible to the installer tools.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        MyBase.New()

        'コンポーネント初期化呼び出しを含みます。
        InitializeComponent()

    End Sub

    'Installer はコンポーネントのリストをオーバーライドしてクリーンアップを強制します。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム コンポーネント デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは、Windows フォーム コンポーネント デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更してください。  
    'コード エディタを使用して変更しないでください。
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "SelsaVia"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

End Class

''' <summary>
''' Runs two TCP listeners: the web port read from the config file, and the fixed ConPortNumber.
''' Each accepted connection on either port gets its own ClientAccess thread, so both ports accept
''' HTTP requests and SYSTEM_MESSAGE commands alike.
''' </summary>
Public Class SelsaVia
    Inherits System.ServiceProcess.ServiceBase

    Private ListenThread As Thread  'シンクロナスソケット用スレッド
    Private TcpCli As TcpClient
    Private Tlistener As TcpListener
    ''' <summary>
    ''' Checked right after each accept. OnSStop clears it and then connects to itself, so the
    ''' blocked accept returns and the loop exits.
    ''' </summary>
    Public [Continue] As Boolean      'スレッドをACTのメインルーチンで制御する用
    ''' <summary>
    ''' Handlers for connections on the web port. Finished ones are pruned each time a new
    ''' connection arrives.
    ''' </summary>
    Public ClientAccesses As ArrayList 'アクセスのたびに生成されるスレッドのための配列

    Private ListenThread2 As Thread  'シンクロナスソケット用スレッド
    Private TcpCli2 As TcpClient
    Private Tlistener2 As TcpListener
    Public Continue2 As Boolean         'スレッドをACTのメインルーチンで制御する用
    Public ClientAccesses2 As ArrayList 'アクセスのたびに生成されるスレッドのための配列
    ''' <summary>
    ''' Computed once by GetPathName when the service object is constructed.
    ''' </summary>
    Public XMLFileName As String = GetPathName() & "config.xml"
    Public PortNumber As Integer 'Webサーバのポートナンバー
    Public ServiceDir As String 'Webサーバが外部に公開するディレクトリ

    ''' <summary>
    ''' 1 while the web listener runs and 0 after OnSStop. OnStop and the start/stop commands branch
    ''' on it.
    ''' </summary>
    Public ServerStatus As Integer
    ''' <summary>
    ''' CRLF, used to end HTTP header lines and as a value terminator in FormRequest.
    ''' </summary>
    Public CPARAM As String = vbCrLf '改行コード

    ''' <summary>
    ''' The management port is fixed here and is not read from the config file.
    ''' </summary>
    Private ConPortNumber As Integer = 8777

    ''' <summary> 
    ''' 必要なデザイナ変数です。 
    ''' </summary> 
    Private components As System.ComponentModel.IContainer = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary> 
    ''' 使用されているリソースをすべてクリーンアップします。 
    ''' </summary> 
    ''' <param name="disposing">マネージ リソースが破棄される場合 true、破棄されない場合は false です。</param> 
    ''' <remarks></remarks> 
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary> 
    ''' メイン エントリ ポイントです。 
    ''' </summary> 
    ''' <remarks></remarks> 
    <MTAThread()> Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SelsaVia}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary> 
    ''' デザイナ サポートに必要なメソッドです。
    ''' このメソッドの内容をコード エディタで変更しないでください。 
    ''' </summary> 
    ''' <remarks></remarks> 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'SelsaVia
        '
        Me.ServiceName = "SelsaVia"

    End Sub

    ''' <summary> 
    ''' サービスを開始するための実行コードを指定します。 
    ''' OnStart メソッドは、起動引数を引数として使用サービスが開始される必要があります
    ''' </summary> 
    ''' <param name="args">サービス実行中に使用され変数の一覧です</param> 
    ''' <remarks></remarks> 
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' ここにサービスを開始する処理を記述します。
        OnSStart()
        ' The management listener is started separately, so stopping the web listener through a
        ' "stop" command leaves port 8777 open to receive "start".
        OnManagerStart()
    End Sub

    ''' <summary> 
    ''' サービスを停止するための実行コードを指定します。  
    ''' OnStop メソッドは、サービスが停止する必要があることがある場合に呼び出されます。 
    ''' </summary> 
    ''' <remarks></remarks> 
    Protected Overrides Sub OnStop()
        ' ここにサービスを停止する処理を記述します。
        If ServerStatus = 1 Then OnSStop()
        ' OnSStop runs only when status is 1, because the web listener may already have been
        ' stopped by a command. The management listener is always stopped.
        OnManagerStop()
    End Sub


    ''' <summary>
    ''' WebServiceのMAINルーチン
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnSStart()


        [Continue] = True
        ' Config values are reread on each start; the port string is converted implicitly to
        ' Integer.
        PortNumber = GetXmlValue("portnumber")
        ServiceDir = GetXmlValue("dir")
        ' The single-argument TcpListener constructor binds to every local address on that port.
        Tlistener = New TcpListener(PortNumber)

        ListenThread = New Thread(AddressOf ListenerStart)
        ListenThread.Start()

        ' Set after the thread starts, so a "start" command sees 1 from this point on.
        ServerStatus = 1

    End Sub

    ''' <summary>
    ''' ACTify終了ルーチン
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnSStop()

        Dim TcpCliBlock As New TcpClient
        'スレッドを停止させる
        [Continue] = False

        ' This throwaway connection wakes the accept blocked in ListenerStart. The loop then sees
        ' Continue is False and exits before Stop is called.
        TcpCliBlock.Connect("localhost", PortNumber)
        TcpCliBlock.Close()
        Tlistener.Stop()

        If IsReference(TcpCli) Then
            Try
                ' TcpCli is the last connection accepted, often the wake-up one. Errors on closing
                ' it are ignored.
                TcpCli.Close()
            Catch
            End Try
        End If

        ' Ends the listener thread if it has not already left its loop.
        ListenThread.Abort()
        ServerStatus = 0
    End Sub

    Private Sub OnManagerStart()

        Continue2 = True

        Tlistener2 = New TcpListener(ConPortNumber)

        ListenThread2 = New Thread(AddressOf ListenerStart2)
        ListenThread2.Start()
    End Sub

    Private Sub OnManagerStop()
        Dim TcpCliBlock As New TcpClient

        Continue2 = False

        TcpCliBlock.Connect("localhost", ConPortNumber)
        TcpCliBlock.Close()
        Tlistener2.Stop()

        If IsReference(TcpCli2) Then
            Try
                TcpCli2.Close()
            Catch
            End Try
        End If

        ListenThread2.Abort()
    End Sub

    ''' <summary>
    ''' 非同期なコネクションに対応するメソッド
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ListenerStart()
        ' Owns the client list and starts the listener on this thread. Each pass accepts, checks
        ' the flag, prunes finished handlers, adds a new one and starts it.
        Dim ClientAccessesIndex As Integer


        ClientAccesses = New ArrayList()
        Tlistener.Start()

        Do

            'クライアントの保存
            TcpCli = Tlistener.AcceptTcpClient
            'スレッドを停止する
            'Returnより正確に制御できる
            If [Continue] = False Then Exit Do

            'Listener中に次々に生成されるクライアントへの新しいスレッドを生成
            'ClientAccess.vb内で定義されるクラスを呼び出している
            '終わったスレッドを配列から外す
            For ClientAccessesIndex = ClientAccesses.Count - 1 To 0 Step -1
                ' Walking backwards means RemoveAt never shifts an index still to be visited.
                ' ArrayList items are Object, so ClientThread is reached through late binding.
                If Not ClientAccesses(ClientAccessesIndex).ClientThread.IsAlive Then ClientAccesses.RemoveAt(ClientAccessesIndex)
            Next
            ' ArrayList.Add returns the new item's index, which the next line uses to start it.
            ClientAccessesIndex = ClientAccesses.Add(New ClientAccess(TcpCli, Me))

            ' 新しく生成されたスレッドをスタートさせる
            ' ClientAccess.vbのSubルーチンを呼び出し
            ClientAccesses(ClientAccessesIndex).CAStart()

        Loop
    End Sub

    Private Sub ListenerStart2()
        Dim ClientAccessesIndex2 As Integer


        ClientAccesses2 = New ArrayList()
        Tlistener2.Start()

        Do

            'クライアントの保存
            TcpCli2 = Tlistener2.AcceptTcpClient
            'スレッドを停止する
            'Returnより正確に制御できる
            If Continue2 = False Then Exit Do

            'Listener中に次々に生成されるクライアントへの新しいスレッドを生成
            'ClientAccess.vb内で定義されるクラスを呼び出している
            '終わったスレッドを配列から外す
            For ClientAccessesIndex2 = ClientAccesses2.Count - 1 To 0 Step -1
                If Not ClientAccesses2(ClientAccessesIndex2).ClientThread.IsAlive Then ClientAccesses2.RemoveAt(ClientAccessesIndex2)
            Next
            ClientAccessesIndex2 = ClientAccesses2.Add(New ClientAccess(TcpCli2, Me))

            ' 新しく生成されたスレッドをスタートさせる
            ' ClientAccess.vbのSubルーチンを呼び出し
            ClientAccesses2(ClientAccessesIndex2).CAStart()

        Loop
    End Sub

    ''' <summary>
    '''  Access用 ファイル名を取得
    '''
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetPathName() As String

        Dim sPN As String
        sPN = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' Keeps all but the last 22 characters of the executing assembly's full path. That prefix
        ' is joined directly with file names such as config.xml and the database file.
        sPN = Left(sPN, Len(sPN) - 22)

        Return sPN
    End Function

    ''' <summary>
    ''' AccessDB ConnectionString作成 ファイル名を取得
    '''
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetConnStr() As String

        Dim sPN As String
        ' Uses the Jet 4.0 OLE DB provider, with the database file in the same directory as
        ' config.xml.
        sPN = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GetPathName() & "Northwind.mdb"
        Return sPN
    End Function

    ''' <summary>
    ''' ACTコンフィグXMLファイル読み込み機能(タグ名指定型)
    ''' 
    ''' </summary>
    ''' <param name="sTagName">取り出したいタグ名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetXmlValue(ByVal sTagName As String) As String

        Dim ADomTree As New XmlDocument
        Dim xmlNE As XmlNodeList

        ' Load throws if the config file is missing, and that propagates out of OnSStart.
        ADomTree.Load(XMLFileName)
        xmlNE = ADomTree.GetElementsByTagName(sTagName)

        GetXmlValue = ""
        If xmlNE.Count > 0 Then
            If Not (xmlNE(0).FirstChild Is Nothing) Then
                GetXmlValue = xmlNE(0).FirstChild.Value
            End If
        End If

        ' An empty or missing value falls back to port 8080 or the program directory. Any other
        ' tag returns "".
        Select Case GetXmlValue
            Case ""
                Select Case sTagName
                    Case "portnumber"
                        GetXmlValue = "8080"
                    Case "dir"
                        GetXmlValue = GetPathName()
                End Select
        End Select


    End Function

End Class
