Partial Public Class frmDebug
    Inherits System.Windows.Forms.Form

    'Form はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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

    Friend WithEvents txtst1 As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    '注: 以下のプロシージャは Windows フォーム デザイナで必要です。
    '変更にはWindows フォーム デザイナを使用してください。
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmDebug))
        Me.txtst1 = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'txtst1
        '
        Me.txtst1.AccessibleDescription = resources.GetString("txtst1.AccessibleDescription")
        Me.txtst1.AccessibleName = resources.GetString("txtst1.AccessibleName")
        Me.txtst1.Anchor = CType(resources.GetObject("txtst1.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.txtst1.AutoSize = CType(resources.GetObject("txtst1.AutoSize"), Boolean)
        Me.txtst1.BackgroundImage = CType(resources.GetObject("txtst1.BackgroundImage"), System.Drawing.Image)
        Me.txtst1.Dock = CType(resources.GetObject("txtst1.Dock"), System.Windows.Forms.DockStyle)
        Me.txtst1.Enabled = CType(resources.GetObject("txtst1.Enabled"), Boolean)
        Me.txtst1.Font = CType(resources.GetObject("txtst1.Font"), System.Drawing.Font)
        Me.txtst1.ImeMode = CType(resources.GetObject("txtst1.ImeMode"), System.Windows.Forms.ImeMode)
        Me.txtst1.Location = CType(resources.GetObject("txtst1.Location"), System.Drawing.Point)
        Me.txtst1.MaxLength = CType(resources.GetObject("txtst1.MaxLength"), Integer)
        Me.txtst1.Multiline = CType(resources.GetObject("txtst1.Multiline"), Boolean)
        Me.txtst1.Name = "txtst1"
        Me.txtst1.PasswordChar = CType(resources.GetObject("txtst1.PasswordChar"), Char)
        Me.txtst1.RightToLeft = CType(resources.GetObject("txtst1.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.txtst1.ScrollBars = CType(resources.GetObject("txtst1.ScrollBars"), System.Windows.Forms.ScrollBars)
        Me.txtst1.Size = CType(resources.GetObject("txtst1.Size"), System.Drawing.Size)
        Me.txtst1.TabIndex = CType(resources.GetObject("txtst1.TabIndex"), Integer)
        Me.txtst1.Text = resources.GetString("txtst1.Text")
        Me.txtst1.TextAlign = CType(resources.GetObject("txtst1.TextAlign"), System.Windows.Forms.HorizontalAlignment)
        Me.txtst1.Visible = CType(resources.GetObject("txtst1.Visible"), Boolean)
        Me.txtst1.WordWrap = CType(resources.GetObject("txtst1.WordWrap"), Boolean)
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'frmDebug
        '
        Me.AccessibleDescription = resources.GetString("$this.AccessibleDescription")
        Me.AccessibleName = resources.GetString("$this.AccessibleName")
        Me.AutoScale = False
        Me.AutoScaleBaseSize = CType(resources.GetObject("$this.AutoScaleBaseSize"), System.Drawing.Size)
        Me.AutoScroll = CType(resources.GetObject("$this.AutoScroll"), Boolean)
        Me.AutoScrollMargin = CType(resources.GetObject("$this.AutoScrollMargin"), System.Drawing.Size)
        Me.AutoScrollMinSize = CType(resources.GetObject("$this.AutoScrollMinSize"), System.Drawing.Size)
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = CType(resources.GetObject("$this.ClientSize"), System.Drawing.Size)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtst1)
        Me.Enabled = CType(resources.GetObject("$this.Enabled"), Boolean)
        Me.Font = CType(resources.GetObject("$this.Font"), System.Drawing.Font)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.ImeMode = CType(resources.GetObject("$this.ImeMode"), System.Windows.Forms.ImeMode)
        Me.Location = CType(resources.GetObject("$this.Location"), System.Drawing.Point)
        Me.MaximumSize = CType(resources.GetObject("$this.MaximumSize"), System.Drawing.Size)
        Me.MinimumSize = CType(resources.GetObject("$this.MinimumSize"), System.Drawing.Size)
        Me.Name = "frmDebug"
        Me.RightToLeft = CType(resources.GetObject("$this.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.ShowInTaskbar = False
        Me.StartPosition = CType(resources.GetObject("$this.StartPosition"), System.Windows.Forms.FormStartPosition)
        Me.Text = resources.GetString("$this.Text")
        Me.ResumeLayout(False)

    End Sub

End Class
