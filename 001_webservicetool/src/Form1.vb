' Lets the user start and stop the SelsaVia Windows service: the load handler creates the shared
' controller and enables the button that matches the current status, and each click handler sends
' its command, then swaps the buttons.
Imports System.ServiceProcess

Partial Public Class Form1

    ''' <summary>
    ''' Created only in Form1_Load, so the click handlers rely on Load having run first.
    ''' </summary>
    Dim svControl As ServiceController

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        svControl.Start()
        btnStart.Enabled = False
        btnStop.Enabled = True
        lblMsg.Text = "SelsaVia サービスを開始しました"
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        svControl.Stop()
        btnStop.Enabled = False
        btnStart.Enabled = True
        lblMsg.Text = "SelsaVia サービスを停止しました"
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        svControl = New ServiceController("SelsaVia")
        ' Only Stopped and StopPending enable Start; any other status, including StartPending, is
        ' treated as running.
        If svControl.Status.Equals(ServiceControllerStatus.Stopped) Or svControl.Status.Equals(ServiceControllerStatus.StopPending) Then
            btnStart.Enabled = True
            btnStop.Enabled = False
            lblMsg.Text = "SelsaVia サービスは停止しています"
        Else
            btnStart.Enabled = False
            btnStop.Enabled = True
            lblMsg.Text = "SelsaVia サービスは開始しています"
        End If
    End Sub
End Class
