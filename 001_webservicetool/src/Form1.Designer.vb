Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナ サポート用"

    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnStop = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.lblMsg = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(208, 8)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(64, 24)
        Me.btnStop.TabIndex = 17
        Me.btnStop.Text = "停止"
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(136, 8)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(64, 24)
        Me.btnStart.TabIndex = 15
        Me.btnStart.Text = "開始"
        '
        'lblMsg
        '
        Me.lblMsg.Location = New System.Drawing.Point(16, 56)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(256, 24)
        Me.lblMsg.TabIndex = 18
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(292, 85)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblMsg, Me.btnStop, Me.btnStart})
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "サービスマネージャ"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
