''' <summary>
''' Tells the user, in Japanese, that the settings change succeeded and a restart is needed to apply
''' it; the button closes the form.
''' </summary>
Public Class MsgForm

    Private Sub MsgForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = "設定の変更が正常に終了しました。" + ControlChars.CrLf + _
            "設定を有効にするには再起動を行う必要があります。"
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
