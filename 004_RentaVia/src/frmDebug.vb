''' <summary>
''' Form that starts Timer1 when it loads and repaints itself on every tick, so its display is
''' redrawn continually while it is open.
''' </summary>
Public Class frmDebug

    Public Sub New()
        MyBase.New()
        '   Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    Private Sub frmDebug_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.Refresh()

    End Sub

End Class
