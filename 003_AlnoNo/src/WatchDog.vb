''' <summary>
''' Runs a watchdog agent that keeps a listener socket open, answers server commands, receives an
''' update package and applies it. Form1_Load loads or creates the config, starts a two-second timer
''' and starts the listener. Both the listener and outgoing client connections route messages
''' through TcpIpEventHandler to CmdDecode_n_Instruct, which replies and records state in fields.
''' ListenerMode and ExecXMLUpdate are the hand-off: the handlers only set them, and Timer1_Tick
''' acts on them, aborting or restarting the listener and calling UpDateMain once "WatchDocUpdate
''' finished" arrives. After an update, a new server connection reports the result; for a
''' self-update, a helper is launched instead, and a later start with the -MySeflUpDate flag reports
''' success.
''' </summary>
Public Class WatchDog

    ''' <summary>
    ''' iTcpIp holds the latest outgoing server connection and is replaced on each ServerConnect;
    ''' iTcpIpListener is the incoming side and is replaced on each StartListener.
    ''' </summary>
    Private iTcpIp As TCPIP
    Private iTcpIpListener As TCPIP
    Private ALCnt As Integer         'キープアライブカウント
    Private ExecXMLName As String   'アップデートするXMLファイル名
    ''' <summary>
    ''' The decoder sets this to 1 on "WatchDocUpdate finished", UpDateMain sets it back to 0, and
    ''' Timer1_Tick reads it.
    ''' </summary>
    Private ExecXMLUpdate As Integer  'アップデート部分実行フラグ（アップデートマスターから） 0:メイン部分をルーチン実行する 1：実行されない
    '                                                           2: アップデートを終了しリスナーを再起動する
    Private ListenerMode As Integer   'リスナー状態 0:待機状態 1:起動中 2:アボート 3:再起動待ち
    
    'コンフィグレーション情報 セーブされる
    Private Conf As Config
    '=== コンフィグレーションのデフォルト設定 =========
    Const ConfFile As String = "ICCWDSet.cfg"
    ''' <summary>
    ''' Defaults fill Conf first; a config file overrides only the keys it contains, and when no
    ''' file exists these values are written out to create it.
    ''' </summary>
    Const CF_ServerIP As String = "172.29.1.210"
    Const CF_ServerPort As Integer = 2032
    Const CF_ListenerPort As Integer = 3032
    Const CF_StatusWindowVisible As Boolean = False
    ''' <summary>
    ''' Sent to the server as "WDUpdateStatus" when it sends HALLO with UQID 0.
    ''' </summary>
    Private UpDateResult As String        'アップデートの結果 "SUCCESS" or "FAILED"
    Private NowUpDateing As Integer   '0:アップデート中でない 1:アップデート中
    ''' <summary>
    ''' An empty value skips the MD5 check on FileRecive.
    ''' </summary>
    Private DownLoadMD5 As String     '受信中ファイルのMD5（FileInfoから）

    'キープアライブ用タイマー
    Dim Timer1 As System.Timers.Timer

    'DNT情報をXMLで保存
    Const LogNum As Integer = 4
    ''' <summary>
    ''' There are 27 slots; only 0 to 25 are filled, sorted and written.
    ''' </summary>
    Dim DNTBuf(26) As DNTInfo


    ''' <summary>
    ''' Must run before anything else: it creates Conf, which ServerConnect, StartListener and the
    ''' config readers all dereference, and it sets the flags the timer tests.
    ''' </summary>
    Public Sub Form1_Load()

        '起動時処理

        ' アプリケーション ディレクトリから構成ファイルを読み込む 
        WatchDebug(1, "WatchDogスタート")
        InitLogManagement(LogNum, "WatchDog", 10000, 2)

        ListenerMode = 0
        ExecXMLName = ""
        ExecXMLUpdate = 0
        NowUpDateing = 0

        '設定情報の初期化（コンストラクタで行っても良い）
        Conf = New Config
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible

        ' 同じフォルダに設定ファイルがなければ作成する
        If Dir(GetAppPath() & "\" & ConfFile, FileAttribute.Normal) = "" Then
            WriteConfigFile(GetAppPath() & "\" & ConfFile)
        Else
            ' Values read here replace the defaults just set, key by key; a key absent from the
            ' file keeps its default.
            ReadConfigFile(GetAppPath() & "\" & ConfFile)
        End If
        '見つかったコンフィグを表示
        WriteLog(LogNum, "ServerIP = " & Conf.ServerIPAddress)
        WriteLog(LogNum, "ServerPort = " & CStr(Conf.ServerPort))
        WriteLog(LogNum, "ListenerPort = " & CStr(Conf.ListenerPort))
        WriteLog(LogNum, "WindowVisible = " & CStr(Conf.StatusWindowVisible))

        'キープアライブリクエスト用
        Timer1 = New System.Timers.Timer
        ' Elapsed is raised on a thread-pool thread every 2000 ms, so the tick runs alongside the
        ' socket handlers and communicates with them through ListenerMode and ExecXMLUpdate.
        AddHandler Timer1.Elapsed, AddressOf Timer1_Tick
        Timer1.Interval = 2000
        Timer1.Enabled = True

        StartListener()

        WriteLog(LogNum, "コマンドライン=" & Environment.CommandLine)
        ' The flag is the CommandLine that MakeMySelfUpdateXML attaches to the copied module's
        ' entry, so its presence is taken as a completed self-update; the new connection then
        ' answers HALLO with SUCCESS.
        If InStr(Environment.CommandLine, "-MySeflUpDate") <> 0 Then
            'サーバーに自己アップデート成功を通知する
            UpDateResult = "SUCCESS"

            ServerConnect()
            WriteLog(LogNum, "サーバに成功を通知します")

        End If

    End Sub

    Public Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Aborts the listener only when ListenerMode marks it as running.
        If ListenerMode = 1 Then
            iTcpIpListener.AbortListener()
        End If

    End Sub

    ''' <summary>
    ''' Works as a state machine driven by the handlers: they set ListenerMode and ExecXMLUpdate,
    ''' and this tick performs the slow socket and update work outside their locks.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' A tick that comes while the last one still runs (an update) is skipped.
        If Not Threading.Monitor.TryEnter(Timer1) Then Exit Sub
        Try
            WatchDebug(1, "WatchDog")

            '-------- リスナーの処理 ---------------------------------
            Select Case ListenerMode
                ' Modes 0 and 1 need no action: idle, or listening.
                Case 0
                Case 1
                Case 2     '2: アボート
                    ' A listener error becomes an abort followed by mode 0; the listener is not
                    ' restarted from this case.
                    iTcpIpListener.AbortListener()
                    ListenerMode = 0
                Case 3     '3: 再起動待ち
                    ' Restart waits until no update is pending. Example: after UpDateMain sets
                    ' mode 3 and clears ExecXMLUpdate, the next tick sleeps 500 ms and starts a
                    ' new listener.
                    If ExecXMLUpdate = 0 Then
                        System.Threading.Thread.Sleep(500)
                        ListenerMode = 0
                        StartListener()
                    End If
            End Select

            ' The listener is shut down before the update is applied; UpDateMain then sets mode 3
            ' or 0, which decides whether a later tick restarts it.
            If ExecXMLUpdate = 1 Then         'アップデートXMLの処理
                If ListenerMode = 1 Then
                    iTcpIpListener.AbortListener()
                End If
                ListenerMode = 0
                System.Threading.Thread.Sleep(500)
                UpDateMain(ExecXMLName)
            End If
        Finally
            ' Released in Finally, so an exception during the update does not leave every later
            ' tick skipped.
            Threading.Monitor.Exit(Timer1)
        End Try
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Opens a new client connection to the server; its replies are handled like listener
        ' traffic.
        ServerConnect()


    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stops the current client connection and detaches its handler; iTcpIp must already have
        ' been set by ServerConnect.
        iTcpIp.AbortReceive()
        RemoveHandler iTcpIp.Receive, AddressOf TcpIpEventHandler
    End Sub

    ''' <summary>
    ''' Appends one line to Watchdog.log in the application folder, opening and closing the file on
    ''' each call; FileClose takes the file number in a one-element array.
    ''' </summary>
    Function WriteLog_old(ByVal LogMsg As String)
        Dim fNum As Integer

        fNum = FreeFile()
        FileOpen(fNum, GetAppPath() & "\Watchdog.log", OpenMode.Append)
        PrintLine(fNum, LogMsg)
        Dim tmp() As Integer
        ReDim tmp(0)
        tmp(0) = fNum
        FileClose(tmp)

    End Function
    Private Function ServerConnect()

        ' Each call makes a new TCPIP client and replaces iTcpIp, and whatever the server sends
        ' arrives in TcpIpEventHandler. This is how an update result is reported, since the server
        ' reads it with HALLO.
        iTcpIp = New TCPIP
        AddHandler iTcpIp.Receive, AddressOf TcpIpEventHandler

        '----- 通常動作 -------
        '-- 接続先には値を設定し、接続要求を出すだけ
        iTcpIp.Params = 0             '0: クライアント起動へ     1:リスナー起動
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 5000
        iTcpIp.TransMode = 0          '0:コマンド   1:ファイル転送
        iTcpIp.StartReceive()

        Return Nothing
    End Function
    Private Function SendCommand(ByVal Cmd As String, ByVal NetWrite As System.IO.StreamWriter)

        ' Flushes at once so the peer receives the line without waiting for more output, then logs
        ' what was sent.
        NetWrite.WriteLine(Cmd)
        NetWrite.Flush()

        WriteLog(LogNum, "Send->" & Cmd)

        Return Nothing
    End Function
    Private Function StartListener()
        '-------------スタート前の処理 Listener ----------------------
        iTcpIpListener = New TCPIP
        AddHandler iTcpIpListener.Listener, AddressOf TCPListenerHandler
        AddHandler iTcpIpListener.Receive, AddressOf TcpIpEventHandler

        iTcpIpListener.Params = 1             '0: クライアント起動へ     1:リスナー起動
        iTcpIpListener.IPAddress = System.Net.Dns.GetHostName
        iTcpIpListener.Port = Conf.ListenerPort
        iTcpIpListener.TransMode = 0          '0:コマンド   1:ファイル転送
        iTcpIpListener.SendTImeOut = 5000
        iTcpIpListener.StartListener()

        WriteLog(LogNum, "リスナー起動")
        ListenerMode = 1

        Return Nothing
    End Function
    Private Sub TcpIpEventHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        ' SyncLock Me makes this handler and TCPListenerHandler take turns, so one thread at a
        ' time runs the decoder and sets the fields it touches.
        SyncLock Me

            ' Keep-alive replies are only counted, which keeps them out of the log.
            If e.msg = "ALive" Then
                ALCnt = ALCnt + 1
            Else
                WriteLog(LogNum, e.msg)
            End If

            CmdDecode_n_Instruct(sender, e)
        End SyncLock

    End Sub

    Private Sub TCPListenerHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        SyncLock Me
            ' Status events only set ListenerMode; the actual abort or restart is left to
            ' Timer1_Tick.
            Select Case e.Command
                Case "Connect"
                    CmdDecode_n_Instruct(sender, e)
                Case "ErrorIP"
                    WriteLog(LogNum, e.msg)
                    ListenerMode = 2      'リスナー中止要請を出す
                Case "ErrorListenerStart"
                    WriteLog(LogNum, e.msg)
                    ListenerMode = 2      'リスナー中止要請を出す
                Case "EndListener"        '自己アップデート前のみ
                    WriteLog(LogNum, e.msg)
                    ' Mode 3 makes the timer start a new listener once no update is pending.
                    ListenerMode = 3      '再起動待ちに入る
            End Select
        End SyncLock
    End Sub

    Private Function CmdDecode_n_Instruct(ByVal sender As Object, ByVal Args As TCPIPEventParam)
        'コマンド条件実行部

        Dim Cmd As String
        Dim FileSize As Integer
        Dim FileName As String
        Dim NetWrite As System.IO.StreamWriter   'コマンドでは使わない
        Dim InstallPath As String
        Dim flInfo As FileInfo

        ' Replies go out on the stream of the connection that sent Cmd. The Select matches
        ' case-insensitively, while the If blocks below use exact-case equality or a prefix test.
        Cmd = Args.Command
        NetWrite = Args.WriteStreem
        Select Case StrConv(Cmd, VbStrConv.Uppercase)
            Case "CONNECT"    'WatchDog に接続した。

            Case "PING"   'KeepAlive信号 Watchdogは10分に１回送る
                SendCommand("ALive", NetWrite)

            Case "MC_AUTOUPDATE"  'Watchdogをアップデートする。
                SendCommand("WatchDocUpdate", NetWrite)

            Case "HALLO"          '初期化
                ' HALLO replies depend on the connection's UQID: 0 reports the last update result,
                ' 1 asks for an update, and other values get no reply.
                Select Case Args.UQID
                    Case 0         'Watchdog アップデート結果 SUCCESS or FAILED
                        SendCommand("WDUpdateStatus " & UpDateResult, NetWrite)
                    Case 1         'Watchdog アップデート開始
                        SendCommand("WatchDocUpdate", NetWrite)
                End Select

            Case "DNTREQSEND"     '鍵配布データなので返却
                SendCommand("ACK_DNTREQSEND", NetWrite)

        End Select

        If Cmd = "ExecuteUpdate" Then      '更新実行
            SendCommand("AutoUpdate", NetWrite)
        End If

        ' Prepares the sending connection object to receive a file. Path, size and file mode are
        ' set only after the name is confined to the temp folder. Example:
        ' "FileName=agent.zip;FileLength=1024" stores <temp>\agent.zip with size 1024 and switches
        ' to TransMode 1.
        If Mid(Cmd, 1, 8) = "FileInfo" Then
            flInfo = ParseCommandForFileInfo(Cmd)
            FileSize = flInfo.FileLenght
            flInfo = ParseCommandForFileInfo(Cmd)
            FileName = flInfo.FileName
            WriteLog(LogNum, FileName & "[" & CStr(FileSize) & "]")
            ' Get the system's temp folder
            InstallPath = System.IO.Path.GetTempPath
            System.IO.Directory.CreateDirectory(InstallPath)
            Dim DownLoadPath As String = GetPathInFolder(InstallPath, FileName)
            ' An empty result means the name escapes the temp folder (for example ..\x.exe); the
            ' file is then not accepted and no acknowledgement is sent.
            If DownLoadPath = "" Then
                WriteLog(LogNum, "The file information are incorrect: file name is outside the install folder")
            Else
                sender.DownLoadFileName = DownLoadPath
                sender.DownLoadFilesize = FileSize
                DownLoadMD5 = flInfo.MD5_checksum
                sender.TransMode = 1
                SendCommand("WatchDocFile info recieved", NetWrite)
            End If
        End If

        If Cmd = "FileRecive" Then              'アップデートファイルの受信
            ' A file whose MD5 is not the one FileInfo gave is deleted and, as a failed receive, not
            ' acknowledged.
            If DownLoadMD5 <> "" And LCase(DownLoadMD5) <> New UpDateFile().GetMD5File(sender.DownLoadFileName) Then
                WriteLog(LogNum, "MD5が一致しません " & sender.DownLoadFileName)
                Kill(sender.DownLoadFileName)
            Else
                SendCommand("WatchDocUpdate recieved", NetWrite)
            End If
        End If

        ' Queues the update instead of running it here: after the session close is sent, the timer
        ' sees ExecXMLUpdate = 1 and runs AgUd.xml from the temp folder.
        If Cmd = "WatchDocUpdate finished" Then   '全てのセットのWatchDogにアップデートが済んだ
            SendCommand("ByeNSessionClose", NetWrite)

            ' AdjustPath guarantees the backslash before the file name is appended.
            InstallPath = AdjustPath(System.IO.Path.GetTempPath)
            ExecXMLName = InstallPath & "AgUd.xml"
            ExecXMLUpdate = 1                'アップデートXMLの処理を実行する
        End If

        'WatchDog --> Utility   個別ホストのDNTデータの受信
        If Mid(Cmd, 1, 11) = "DNTDataInfo" Then

            ' The parse result is not acted on; ALive is sent back either way.
            If ParseCommandForDNTDataInfo(Cmd) = 0 Then
            End If

            SendCommand("ALive", NetWrite)

        End If

        Return Nothing

    End Function
    'DNT情報のパース
    Private Function ParseCommandForDNTDataInfo(ByVal CommandStr As String) As Integer
        Dim ResultStr As Integer
        Dim WsStr As String
        Dim ExtMCObj As ExtModComm
        Dim iResult As Integer
        Dim I As Integer

        ResultStr = 0
        ' Drive data starts at character 13, after 12 leading characters; a command of 12
        ' characters or fewer carries none and returns -1.
        If Len(CommandStr) <= 12 Then
            Return -1
        End If
        WsStr = Mid(CommandStr, 13)
        'ドライブ利用データをオブジェクトに格納
        For I = 0 To 25
            ' Each drive takes three characters: letter, type digit, status digit. Example:
            ' payload C31D20 gives entry 0 = C/3/1 and entry 1 = D/2/0. 26 entries need 78
            ' characters, and a missing digit makes CInt throw.
            DNTBuf(I).DrvLet = Mid(WsStr, I * 3 + 1, 1)
            DNTBuf(I).DrvType = CInt(Mid(WsStr, I * 3 + 2, 1))
            DNTBuf(I).DrvStat = CInt(Mid(WsStr, I * 3 + 3, 1))
        Next

        '並び替え
        Dim Iw, Ix As Integer
        Iw = 1
        ' Bubble sort by drive letter: passes repeat until one makes no swap, and they cover
        ' entries 0 to 25 only.
        While (Iw = 1)
            Iw = 0
            For Ix = 0 To 24
                If DNTBuf(Ix).DrvLet > DNTBuf(Ix + 1).DrvLet Then
                    'SWAP処理
                    Dim temp As DNTInfo
                    temp = DNTBuf(Ix)
                    DNTBuf(Ix) = DNTBuf(Ix + 1)
                    DNTBuf(Ix + 1) = temp
                    Iw = 1
                End If
            Next
        End While

        'オブジェクトの内部情報はXMLに記録
        WriteDNTXML()

        '鍵配布情報の出荷モード
        ExtMCObj = New ExtModComm
        iResult = ExtModComm.SendCommandExtMod(256, 0)

        ' Returns 0 whenever the payload is long enough, whatever ExtModComm returned.
        Return ResultStr
    End Function

    'DNTの情報をXML形式で記録
    Private Function WriteDNTXML() As Integer
        Dim J As Integer
        Dim TmpStr1, TmpStr2 As String
        Dim Fp As Integer

        'DvcStatus.txtのファイル作成
        Fp = FreeFile()
        ' OpenMode.Output replaces DvcStatus.txt on each call, so it holds the 26 entries of the
        ' latest message in sorted order.
        FileOpen(Fp, GetAppPath() & "\DvcStatus.txt", OpenMode.Output)
        DNTSetOneLine(Fp, "<User>" & vbCrLf)
        DNTSetOneLine(Fp, vbTab & "<Name> DNTUser </Name>" & vbCrLf)
        DNTSetOneLine(Fp, vbTab & "<Visible> True </Visible>" & vbCrLf)
        For J = 0 To 25
            DNTSetOneLine(Fp, vbTab & "<Device>" & vbCrLf)
            TmpStr1 = "<DriveLetter> " & DNTBuf(J).DrvLet & " </DriveLetter>"
            DNTSetOneLine(Fp, vbTab & vbTab & TmpStr1 & vbCrLf)
            TmpStr1 = "<DevType> " & CStr(DNTBuf(J).DrvType) & " </DevType>"
            DNTSetOneLine(Fp, vbTab & vbTab & TmpStr1 & vbCrLf)
            ' Only status 1 is written as Enable; any other digit becomes Disable.
            If DNTBuf(J).DrvStat = 1 Then
                TmpStr2 = "Enable"
            Else
                TmpStr2 = "Disable"
            End If
            TmpStr1 = "<WriteMode> " & TmpStr2 & " </WriteMode>"
            DNTSetOneLine(Fp, vbTab & vbTab & TmpStr1 & vbCrLf)
            DNTSetOneLine(Fp, vbTab & "</Device>" & vbCrLf)
        Next
        DNTSetOneLine(Fp, "</User>" & vbCrLf)
        Dim tmp() As Integer
        ReDim tmp(0)
        tmp(0) = Fp
        FileClose(tmp)
    End Function

    'ファイルに１行分の文字列を書いて改行
    Private Function DNTSetOneLine(ByVal Fp As Integer, ByVal WsStr As String) As Integer

        ' Print adds no line end, so callers append vbCrLf themselves.
        Print(Fp, WsStr)

    End Function

    ''' <summary>
    ''' Each key is looked up on its own from character 10 onward, so the order of FileName,
    ''' FileLength and MD5 does not matter, and each value runs to the next semicolon. Example:
    ''' "FileInfo:FileName=a.zip;FileLength=1024;MD5=ab12;" gives a.zip, 1024 and ab12. When any
    ''' part is missing, the reason is logged and the function leaves without returning Fi.
    ''' </summary>
    Private Function ParseCommandForFileInfo(ByRef command_Renamed As String) _
    As FileInfo

        ' Positions are Short, so a command longer than 32767 characters overflows the
        ' conversions.
        Dim posStart As Short
        Dim posEnd As Short
        Dim sFileName As String
        Dim sFileLenght As String
        Dim sMD5_checksum As String
        Dim Fi As FileInfo

        Fi.FileLenght = 0
        Fi.FileName = ""
        Fi.Error_Renamed = True

        ' This text is accepted without any fields, leaving zero length and an empty name.
        If command_Renamed = "Update finished" Then
            Fi.Error_Renamed = False
            Return Fi
        End If
        'All info are presents
        'File info : [FileInfo:FileName="xxxxxxxxx";FileLength=xxxxxx;MD5="xxxxxxxx";]
        If Left(command_Renamed, Len("FileInfo:")) <> "FileInfo:" Then
            WriteLog(LogNum, "The file information are incorrect 'FileInfo:' string missing")
            Exit Function
        End If

        'Seach FileName= and then the end return ';'
        posStart = CType(InStr(Len("FileInfo:") + 1, command_Renamed, "FileName="), Short)
        If posStart = 0 Then
            WriteLog(LogNum, "The file information are incorrect 'FileName=' string missing")
            Exit Function
        End If
        posStart = CType(posStart + Len("FileName="), Short)
        ' The first semicolon after "FileName=" ends the name, so a name cannot contain one.
        posEnd = CType(InStr(posStart, command_Renamed, ";"), Short)
        If posEnd = 0 Then
            WriteLog(LogNum, "The file information are incorrect: file name not found")
            Exit Function
        End If
        sFileName = Mid(command_Renamed, posStart, posEnd - posStart)

        'Seach FileLength= and then the end return ';'
        posStart = CType(InStr(Len("FileInfo:") + 1, command_Renamed, "FileLength="), Short)
        If posStart = 0 Then
            WriteLog(LogNum, "The file information are incorrect 'FileLength=' string missing")
            Exit Function
        End If
        posStart = CType(posStart + Len("FileLength="), Short)
        posEnd = CType(InStr(posStart, command_Renamed, ";"), Short)
        If posEnd = 0 Then
            WriteLog(LogNum, "The file information are incorrect: file length not found")
            Exit Function
        End If
        sFileLenght = Mid(command_Renamed, posStart, posEnd - posStart)
        ' IsNumeric guards the Val conversion below, whose result is cast to Integer.
        If IsNumeric(sFileLenght) = False Then
            WriteLog(LogNum, "The file information are incorrect: file length is not numeric")
            Exit Function
        End If

        'Seach MD5= and then the end return ';'
        posStart = CType(InStr(Len("FileInfo:") + 1, command_Renamed, "MD5="), Short)
        If posStart = 0 Then
            WriteLog(LogNum, "The file information are incorrect 'MD5=' string missing")
            Exit Function
        End If
        posStart = CType(posStart + Len("MD5="), Short)
        posEnd = CType(InStr(posStart, command_Renamed, ";"), Short)
        If posEnd = 0 Then
            WriteLog(LogNum, "The file information are incorrect: MD5 signature not found")
            Exit Function
        End If
        sMD5_checksum = Mid(command_Renamed, posStart, posEnd - posStart)


        Fi.FileLenght = CType(Val(sFileLenght), Integer)
        Fi.FileName = sFileName
        Fi.MD5_checksum = sMD5_checksum
        Fi.Error_Renamed = False
        Return Fi

    End Function

    'アップデートXMLを実行する
    Private Function UpDateMain(ByVal UpdateXMLName As String)
        Dim UpDateObj As New ModuleUpDate
        Dim UpDateRet As Integer
        Dim EndMode As Integer       '0:成功 1:失敗 2:自己アップデート

        ' NowUpDateing stops a second run from starting while one is in progress; a repeated call
        ' just returns.
        If NowUpDateing <> 1 Then
            NowUpDateing = 1
            WriteLog(LogNum, "アップデートを開始します。 " & UpdateXMLName)

            EndMode = 0
            UpDateRet = UpDateObj.Execute_UpDate(UpdateXMLName, "")
            WriteLog(LogNum, "アップデート処理を終了。")
            ' Mode 3 makes the next tick restart the listener once ExecXMLUpdate is cleared below.
            ListenerMode = 3

            If UpDateRet = 0 Then
                ' A non-empty MySelfUpdatePath means the update includes this program itself.
                ' MyselfUpdate.xml is written, the helper is launched without waiting, and mode 0
                ' keeps the listener down; success is reported later by a start with
                ' -MySeflUpDate.
                If UpDateObj.MySelfUpdatePath <> "" Then
                    ListenerMode = 0
                    MakeMySelfUpdateXML(UpDateObj.MySelfUpdatePath, UpDateObj.MySelfUpdateName)
                    Shell("""" & GetAppPath() & "\myselfupdate.exe"" """ & GetAppPath() & "\myselfupdate.xml""", AppWinStyle.MinimizedFocus, False, -1)
                    ListenerMode = 0
                    EndMode = 2
                End If
            Else
                ' The update's own log is copied here before FAILED is reported.
                WriteLog(LogNum, UpDateObj.Execute_Update_Log)
                ListenerMode = 3
                EndMode = 1
            End If

            ' Cleared before reporting, so the next tick neither reruns the update nor holds back
            ' the listener restart.
            ExecXMLUpdate = 0
            Select Case EndMode
                Case 0
                    UpDateResult = "SUCCESS"
                    ServerConnect()
                Case 1
                    UpDateResult = "FAILED"
                    ServerConnect()
                ' Self-update: no connection is made here.
                Case 2
            End Select
            NowUpDateing = 0
        End If

        Return Nothing
    End Function

    '自己アップデート用のXMLを作成する
    Private Function MakeMySelfUpdateXML(ByVal SouPath As String, ByVal SouName As String)
        Dim FileIndex As Integer
        Dim CopyMode As Integer
        Dim DestName, DestPath As String
        Dim CmdName, SouFile, OptionStr As String
        Dim UpFile As New UpDateFile

        ' Builds a one-entry update description: copy SouPath plus SouName to %FoundPath% under
        ' the same name, with -MySeflUpDate as that entry's command line.
        UpFile.ModuleName = GetAppName()
        UpFile.AddSearchPathList("%AppPath%")
        UpFile.SourceInstallPath = SouPath
        UpFile.DefaultInstallPath = "%AppPath%"

        SouFile = UpFile.AdjustPath(SouPath) & UpFile.AdjustModuleName(SouName)
        DestPath = "%FoundPath%"
        DestName = SouName
        OptionStr = ""
        CopyMode = 1
        CmdName = "Copy"
        FileIndex = CInt(UpFile.AddUpdateFiles(SouFile, DestPath, DestName, OptionStr, CopyMode, CmdName))
        ' A result of -1 gets no command line.
        If FileIndex <> -1 Then
            UpFile.ChangeFiles(FileIndex).CommandLine = "-MySeflUpDate"
        End If

        XMLOutPutX2(UpFile, UpFile.AdjustPath(GetAppPath()) & "\MyselfUpdate.xml")

        Return Nothing
    End Function

    'アップデート情報をXMLファイルに出力する
    Private Function XMLOutPutX2(ByVal cls As UpDateFile, ByVal FileName As String)
        Dim fs As System.IO.FileStream
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))

        ' Serializes the whole UpDateFile with XmlSerializer; FileMode.Create overwrites any
        ' existing file.
        fs = New System.IO.FileStream(FileName, System.IO.FileMode.Create)
        serializer.Serialize(fs, cls)
        fs.Close()

        Return Nothing
    End Function

    Private Function WriteConfigFile(ByVal FileName As String) As Integer

        Dim uf As Integer
        uf = FreeFile()
        FileOpen(uf, FileName, OpenMode.Output)

        ' Each setting is written as one "key,value" line, the comma-separated pair that
        ' ReadConfigFile reads back with Input.
        PrintLine(uf, "ServerIP," & Conf.ServerIPAddress)
        PrintLine(uf, "ServerPort," & Conf.ServerPort)
        PrintLine(uf, "ListenerPort," & Conf.ListenerPort)
        PrintLine(uf, "WindowVisible," & Conf.StatusWindowVisible)

        Dim tmp() As Integer
        ReDim tmp(0)
        tmp(0) = uf
        FileClose(tmp)

    End Function

    '設定ファイルを読み込む
    Private Function ReadConfigFile(ByVal FileName As String) As Integer

        Dim uf As Integer
        Dim val1, val2 As String

        ' A missing or unopenable file returns -1 and leaves the defaults in Conf.
        If Dir(FileName, FileAttribute.Normal) = "" Then
            Return -1
        End If

        uf = FreeFile()

        Try
            FileOpen(uf, FileName, OpenMode.Input)
        Catch ex As Exception
            Return -1
        End Try

        Do Until EOF(uf)
            ' Input reads comma-delimited fields, so each line yields a key and then a value;
            ' unknown keys are read and ignored, and a non-numeric port or flag makes the
            ' conversion throw.
            Input(uf, val1)             '項目
            Input(uf, val2)             '値
            Select Case StrConv(val1, VbStrConv.Uppercase)
                Case "SERVERIP"
                    Conf.ServerIPAddress = val2
                Case "SERVERPORT"
                    Conf.ServerPort = CType(val2, Integer)
                Case "LISTENERPORT"
                    Conf.ListenerPort = CType(val2, Integer)
                Case "WINDOWVISIBLE"
                    Conf.StatusWindowVisible = CType(val2, Boolean)
            End Select
        Loop

        Dim tmp() As Integer
        ReDim tmp(0)
        tmp(0) = uf
        FileClose(tmp)

        Return 0
    End Function

    Function GetAppPath() As String
        ' Gives the folder of the running assembly with no trailing backslash, the same as GetPath
        ' in the VB6 module.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    Function GetAppName() As String
        Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    'フォルダ内に収まるファイルのフルパスを返す（収まらなければ空文字）
    Private Function GetPathInFolder(ByVal BasePath As String, ByVal FileName As String) As String
        Try
            ' GetFullPath normalizes both paths, so ".." segments are resolved before the prefix
            ' test. Example with base C:\Temp\: a.zip gives C:\Temp\a.zip; ..\a.zip gives C:\a.zip
            ' and is rejected; an empty name resolves to the base itself and fails the length
            ' test. An invalid path throws and also yields an empty string.
            Dim BaseFull As String = System.IO.Path.GetFullPath(AdjustPath(BasePath))
            Dim FullPath As String = System.IO.Path.GetFullPath(BasePath + "\" & FileName)
            If FullPath.Length > BaseFull.Length AndAlso FullPath.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase) Then
                Return FullPath
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Function AdjustPath(ByVal EntPath As String) As String
        Dim EntLen As Integer
        EntLen = Len(EntPath)
        ' Adds a trailing backslash when it is missing, and an empty string stays empty. Example:
        ' C:\Temp becomes C:\Temp\.
        If EntLen <> 0 Then
            If Mid(EntPath, EntLen, 1) <> "\" Then
                EntPath = EntPath & "\"
            End If
        End If
        Return EntPath
    End Function

    Private Function IsRunning(ByRef Process As String) As Boolean
        ' Matches Process case-insensitively as a substring of running program names. It uses the
        ' Toolhelp snapshot for version 1 and PSAPI enumeration for version 2; any other version
        ' returns False. On Error Resume Next lets a failing call fall through to the next
        ' statement.
        On Error Resume Next
        Dim i As Integer, hSnapshot As Integer, RetVal As Integer
        Dim Ret As Boolean, ModuleName As String,
            ExeName As String
        Dim BufSize As Integer, PID() As Integer, PIDCnt As Integer
        Dim cbNeeded As Integer, ModuleHandles(200) As Integer
        Dim Result As Integer, hProcess As Integer

        Ret = False

        Select Case OSVersion.getVersion()
            Case 1
                Dim PE As PROCESSENTRY32
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
                If hSnapshot = 0 Then
                    'Can't get handle
                    IsRunning = Ret
                    Exit Function
                End If

                ' dwSize must hold the structure size before Process32First fills PE.
                PE.dwSize = Len(PE)
                RetVal = Process32First(hSnapshot, PE)
                Do While RetVal
                    ExeName = StrZToStr(PE.szExeFile)
                    If InStr(1, UCase(ExeName), UCase(Process)) > 0 Then
                        Ret = True
                    End If
                    RetVal = Process32Next(hSnapshot, PE)
                Loop
                RetVal = CloseHandle(hSnapshot)

                IsRunning = Ret

            Case 2
                BufSize = 8
                PIDCnt = 96
                ' The PID buffer doubles from 16 bytes until EnumProcesses returns fewer bytes
                ' than it holds, so no ID is cut off. Example: 60 processes (240 bytes) stop the
                ' loop at 256 bytes, which gives PIDCnt 60.
                Do While BufSize <= PIDCnt
                    BufSize = BufSize * 2
                    ReDim PID(CInt(BufSize / 4))
                    Result = EnumProcesses(PID(1), BufSize, PIDCnt)
                Loop
                'Save how many process
                PIDCnt = CInt(PIDCnt / 4)
                For i = 1 To PIDCnt
                    hProcess = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, PID(i))
                    If hProcess Then
                        ' Only the first module handle, the process's main executable, is checked
                        ' against Process.
                        Result = EnumProcessModules(hProcess, ModuleHandles(1), 200, cbNeeded)
                        If Result Then
                            Dim length As Integer
                            ModuleName = Space(MAX_PATH)
                            length = MAX_PATH
                            Result = GetModuleFileNameExA(hProcess, ModuleHandles(1), ModuleName, length)
                            If InStr(1, UCase(Left(ModuleName, Result)), UCase(Process)) > 0 Then
                                Ret = True
                            End If

                        End If
                    End If

                    RetVal = CloseHandle(hProcess)
                Next

                IsRunning = Ret

        End Select
    End Function

End Class
