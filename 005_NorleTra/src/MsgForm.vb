''' <summary>
''' Dialog that, on load, reports that the settings change succeeded and that a restart is needed to
''' apply it, and closes when its button is clicked.
''' </summary>
Public Class MsgForm

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Private Sub MsgForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = "設定の変更が正常に終了しました。" & vbCrLf & "設定を有効にするには再起動を行う必要があります。"
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
