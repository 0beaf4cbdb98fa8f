Module startup
    Sub Main()
        Dim Wd As New WatchDog
        AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf Wd.Form1_Closed
        Wd.Form1_Load()
        System.Windows.Forms.Application.Run()
    End Sub

    ' The debugging hook that 003's startup holds; it does nothing.
    Public Sub WatchDebug(ByVal CtlIdx As Integer, ByVal Msg As String)

    End Sub

    ''' <summary>
    ''' PkAgent.cfg's REBOOTIPL_UPDATEMODE (KEY=VALUE lines), 0 when it is not set: 0 leaves
    ''' NowUD.flg after an update for VeldeFen.
    ''' </summary>
    Public Function RebootIPL_UpdateMode() As Integer
        Dim FileName As String = VB6.GetPath() & "\PkAgent.cfg"
        If System.IO.File.Exists(FileName) Then
            For Each LineStr As String In System.IO.File.ReadAllLines(FileName)
                Dim Param() As String = LineStr.Split("="c, ","c)
                If Param.Length > 1 AndAlso UCase(Trim(Param(0))) = "REBOOTIPL_UPDATEMODE" Then
                    Return CInt(Val(Param(1)))
                End If
            Next
        End If
        Return 0
    End Function
End Module
