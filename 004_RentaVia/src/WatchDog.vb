Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices


Public Class WatchDog


    ''' <summary>
    ''' Connection to the configured server. ServerConnect and ServerConnect_ex each replace it with
    ''' a new instance and attach TcpIpEventHandler to that instance's Receive event.
    ''' </summary>
    Dim iTcpIp As RentaVia.TCPIP
    ''' <summary>
    ''' Listener created by StartListener. Its Listener events go to TCPListenerHandler and its
    ''' Receive events to TcpIpEventHandler, so both end in CmdDecode_n_Instruct.
    ''' </summary>
    Dim iTcpIpListener As RentaVia.TCPIP
    ''' <summary>
    ''' Incremented for each "ALive" message received; nothing in this class reads or resets it.
    ''' </summary>
    Dim ALCnt As Integer


    ''' <summary>
    ''' Set by CmdDecode_n_Instruct when the server sends "WatchDocUpdate finished". It holds the
    ''' temp folder joined to the chosen XML name.
    ''' </summary>
    Dim ExecXMLName As String
    ''' <summary>
    ''' Set to 1 by the decoder, polled by Timer1_Tick, and cleared by UpDateMain. While it is 1,
    ''' the tick does not restart the listener from mode 3.
    ''' </summary>
    Dim ExecXMLUpdate As Integer ''1=execute

    ''' <summary>
    ''' Shared state machine. TCPListenerHandler sets 2 on errors and 3 on end, StartListener sets
    ''' 1, and UpDateMain sets 3 or 0. Timer1_Tick acts on the value every 2 seconds.
    ''' </summary>
    Dim ListenerMode As Integer ''0=Stop 1=start   2=Error Stop    3=End

    ''' <summary>
    ''' Filled from the constants in Form1_Load, then overwritten by any keys found in the config
    ''' file. Both connection methods and StartListener read it.
    ''' </summary>
    Dim Conf As Config
    Const ConfFile As String = "ICCWDSet.cfg"
    ''"ServerIP","172.30.103.19"
    Const CF_ServerIP As String = "172.29.1.210"
    ''"ServerPort", 3031
    Const CF_ServerPort As Integer = 3031

    ''"ListenerPort", 3032
    Const CF_ListenerPort As Integer = 3032

    ''"WindowVisible",0
    Const CF_StatusWindowVisible As Boolean = False


    ''' <summary>
    ''' Sent back as "WDUpdateStatus &lt;value&gt;" when a HALLO arrives with UQID 0. Form1_Load
    ''' sets it to SUCCESS after a self-update start, and UpDateMain sets FAILED.
    ''' </summary>
    Dim UpDateResult As String ''SUCCESS FAILED
    ''' <summary>
    ''' Guards UpDateMain: a call made while it is 1 does nothing.
    ''' </summary>
    Dim NowUpDateing As Integer  ''1=UpDate中
    ''' <summary>
    ''' Checksum taken from the last accepted FileInfo command and checked when "FileRecive"
    ''' arrives. While it is Nothing or "", the check is skipped.
    ''' </summary>
    Dim DownLoadMD5 As String ''受信中ファイルのMD5（FileInfoから）


    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so Timer1_Tick can run
    ''' alongside the socket handlers. Only those handlers take SyncLock Me.
    ''' </summary>
    Dim Timer1 As System.Timers.Timer


    Const LogNum As Integer = 4

    ''' <summary>
    ''' Declared with upper bound 26, so it has 27 elements. ParseCommandForDNTDataInfo and
    ''' WriteDNTXML use only indexes 0 to 25.
    ''' </summary>
    Dim DNTBuf(26) As DNTInfo
    ''' <summary>
    ''' Counts timer ticks from startup.
    ''' </summary>
    Dim TimerCnt As Integer

    ''' <summary>
    ''' Startup order matters: logging first, then the built-in defaults, then the config file,
    ''' because ServerConnect_ex reads Conf. If the file is missing, the defaults are written out so
    ''' the next start finds it. The timer starts before the connections, and the listener is not
    ''' started here.
    ''' </summary>
    Public Sub Form1_Load()

        InitLogManagement(LogNum, "WatchDog", 10000, 2)


        ListenerMode = 0

        ExecXMLName = ""
        ExecXMLUpdate = 0

        NowUpDateing = 0 ''0:UpDateしてない。1:UpDate中
        Conf = New Config
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible

        ' Dir returns "" when no file matches, even if it is hidden, system or read-only.
        If Dir(GetAppPath() & "\ICCWDSet.cfg", vbHidden Or vbSystem Or vbReadOnly) = "" Then
            WriteLog(4, "設定ファイルがありません")
            WriteConfigFile(GetAppPath() & "\ICCWDSet.cfg")
        Else
            WriteLog(4, "設定ファイルを読み込みます" & GetAppPath() & "\ICCWDSet.cfg")
            ReadConfigFile(GetAppPath() & "\ICCWDSet.cfg")
        End If


        WriteLog(4, "ServerIP = " & Conf.ServerIPAddress)
        WriteLog(4, "ServerPort = " & Conf.ServerPort)
        WriteLog(4, "ListenerPort = " & Conf.ListenerPort)
        WriteLog(4, "WindowVisible = " & Conf.StatusWindowVisible)

        '' timer1のイベントハンドラを追加する
        Timer1 = New System.Timers.Timer
        ' The timer fires every 2000 ms. Within this class, StartListener is reached only from the
        ' tick's mode-3 branch.
        AddHandler Timer1.Elapsed, AddressOf Timer1_Tick

        '' インターバルを2秒設定する場合の設定
        Timer1.Interval = 2000

        '' タイマを起動する場合の設定
        Timer1.Enabled = True


        ' Uses Params 1 and a 1,800,000 ms send timeout, unlike ServerConnect's Params 0 and 5000
        ' ms.
        Call ServerConnect_ex()

        WriteLog(4, "コマンドライン=" & Environment.CommandLine)
        ' InStr returns 0 when the text is absent. MakeMySelfUpdateXML puts this same flag on the
        ' copied program's command line, so a restart after a self-update opens a second
        ' connection to report SUCCESS.
        If InStr(Environment.CommandLine, "-MySeflUpDate") <> 0 Then
            UpDateResult = "SUCCESS"
            Call ServerConnect()
            WriteLog(4, "サーバに成功を通知します")
        End If



    End Sub

    ''' <summary>
    ''' Aborts only in mode 1. In other modes iTcpIpListener is left alone, and it may never have
    ''' been created.
    ''' </summary>
    Public Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        If ListenerMode = 1 Then
            iTcpIpListener.AbortListener()
        End If
    End Sub

    ''' <summary>
    ''' Per tick: write a debug mark, advance the listener state machine, run any pending update,
    ''' then stop the process if IsRunning reports the named process.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        WatchDebug(1, "WatchDog")

        TimerCnt += 1
        Select Case (TimerCnt)
            Case 30
        End Select

        ' Transitions: 0 and 1 wait; 2 aborts and returns to 0; 3 with no update pending sleeps
        ' 500 ms and restarts the listener, which sets 1.
        Select Case ListenerMode
            Case 0
                '' StopListenerか未実行

            Case 1
                '' startListener中 何もしない
            Case 2
                '' エラー
                iTcpIpListener.AbortListener()
                ListenerMode = 0
            Case 3
                '' end Listener
                If ExecXMLUpdate = 0 Then
                    '' UpDate not request
                    Threading.Thread.Sleep(500)
                    ListenerMode = 0
                    WriteLog(4, "アップデート後、リスナー再起動")
                    Call StartListener()
                End If
        End Select

        ' The listener is aborted first when it is running and the mode is forced to 0. UpDateMain
        ' then runs the update on this timer thread.
        If ExecXMLUpdate = 1 Then
            If ListenerMode = 1 Then
                iTcpIpListener.AbortListener()
            End If
            ListenerMode = 0

            UpDateMain(ExecXMLName)

        End If


        ' End stops the whole process at once, so the rest of this tick and any later ticks never
        ' run.
        If IsRunning("RentaViaManProc") Then
            WriteLog(4, "終了指示の為、強制終了します")
            End
        End If

    End Sub

    ''' <summary>
    ''' Reconnects through ServerConnect, with the 5000 ms send timeout.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Call ServerConnect()

    End Sub

    ''' <summary>
    ''' Stops receiving on the current server connection and detaches the handler from that instance
    ''' only.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        iTcpIp.AbortReceive()
        RemoveHandler iTcpIp.Receive, AddressOf TcpIpEventHandler
    End Sub

    ''' <summary>
    ''' Appends one line to Watchdog.log in the program folder, opening and closing the file on
    ''' every call.
    ''' </summary>
    Public Function WriteLog_old(ByVal LogMsg As String)
        Dim LfpWDLog As Integer

        LfpWDLog = FreeFile()
        FileOpen(LfpWDLog, GetAppPath() & "\Watchdog.log", OpenMode.Append)
        PrintLine(LfpWDLog, LogMsg)
        FileClose(LfpWDLog)
    End Function

    ''' <summary>
    ''' Each call builds a new TCPIP with Params 0, a 5000 ms send timeout and TransMode 0 (line
    ''' mode). Replies arrive through TcpIpEventHandler.
    ''' </summary>
    Private Function ServerConnect()
        iTcpIp = New TCPIP


        ''ソケットイベント定義
        AddHandler iTcpIp.Receive, AddressOf TcpIpEventHandler

        iTcpIp.Params = 0
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 5000
        iTcpIp.TransMode = 0

        ' UpDateMain later joins iTcpIp.Reve_thread after calling this, so receiving runs on that
        ' thread.
        iTcpIp.StartReceive()
    End Function
    ''' <summary>
    ''' Same as ServerConnect except Params 1 and a 1,800,000 ms (30 minute) send timeout.
    ''' Form1_Load uses it for the first connection.
    ''' </summary>
    Private Function ServerConnect_ex()
        iTcpIp = New TCPIP


        ''ソケットイベント定義
        AddHandler iTcpIp.Receive, AddressOf TcpIpEventHandler

        iTcpIp.Params = 1
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 1800000
        iTcpIp.TransMode = 0

        iTcpIp.StartReceive()
    End Function
    ''' <summary>
    ''' Each command is one line. Flush pushes it out immediately instead of leaving it in the
    ''' writer's buffer.
    ''' </summary>
    Private Function SendCommand(ByVal Cmd As String, ByVal NetWrite As StreamWriter)
        NetWrite.WriteLine(Cmd)
        NetWrite.Flush()
        WriteLog(4, "Send->" & Cmd)
    End Function

    ''' <summary>
    ''' Listens on this host's name at Conf.ListenerPort. Mode is set to 1 only after StartListener
    ''' returns, which tells the tick loop the listener is running.
    ''' </summary>
    Private Function StartListener()
        iTcpIpListener = New TCPIP
        ''イベント定義
        AddHandler iTcpIpListener.Listener, AddressOf TCPListenerHandler
        AddHandler iTcpIpListener.Receive, AddressOf TcpIpEventHandler

        iTcpIpListener.Params = 1
        iTcpIpListener.IPAddress = System.Net.Dns.GetHostName()
        iTcpIpListener.Port = Conf.ListenerPort
        iTcpIpListener.TransMode = 0
        iTcpIpListener.SendTImeOut = 5000
        iTcpIpListener.StartListener()

        WriteLog(4, "リスナー起動")
        ListenerMode = 1
    End Function


    ''' <summary>
    ''' SyncLock Me keeps this handler and TCPListenerHandler from decoding at the same time.
    ''' "ALive" messages are counted rather than logged.
    ''' </summary>
    Private Sub TcpIpEventHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        SyncLock Me
            If e.msg = "ALive" Then
                ALCnt = ALCnt + 1
            Else
                WriteLog(4, e.msg)
            End If

            Call CmdDecode_n_Instruct(sender, e)



        End SyncLock

    End Sub

    ''' <summary>
    ''' "Connect" goes through the shared decoder. Both error events set mode 2 so the next tick
    ''' aborts the listener. "EndListener" sets mode 3 so the next tick restarts it unless an update
    ''' is pending.
    ''' </summary>
    Private Sub TCPListenerHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        SyncLock Me

            Select Case e.Command
                Case "Connect"
                    Call CmdDecode_n_Instruct(sender, e)
                Case "ErrorIP"
                    WriteLog(4, e.msg)
                    ListenerMode = 2
                Case "ErrorListenerStart"
                    WriteLog(4, e.msg)
                    ListenerMode = 2
                Case "EndListener"
                    WriteLog(4, e.msg)
                    ListenerMode = 3

            End Select


        End SyncLock

    End Sub


    ''' <summary>
    ''' Single dispatcher for every inbound line, replying on Args.WriteStreem. The file-transfer
    ''' sequence is FileInfo (switch the socket to file mode), then FileRecive (check MD5,
    ''' acknowledge), then "WatchDocUpdate finished" (schedule the update). sender is typed Object,
    ''' so DownLoadFileName and the other members are resolved late at run time.
    ''' </summary>
    Private Function CmdDecode_n_Instruct(ByVal sender As Object, ByVal Args As TCPIPEventParam)
        Dim CmdLine As String

        CmdLine = Args.Command
        Dim DataLenght As Integer
        Dim FName As String
        Dim DestPath As String
        Dim Fp As StreamWriter

        Fp = Args.WriteStreem


        Dim Cmd As String
        ' Only this Select compares the uppercased text, so "Ping" and "PING" both match. The
        ' checks below compare CmdLine exactly as sent.
        Cmd = StrConv(CmdLine, VbStrConv.Uppercase)
        Select Case Cmd
            Case "CONNECT"
            Case "PING"
                SendCommand("ALive", Fp)
            Case "MC_AUTOUPDATE"
                SendCommand("WatchDocUpdate", Fp)
            Case "HALLO"
                ' UQID 0 gets the last update result; 1 gets an update request. Any other value
                ' gets no reply.
                Select Case Args.UQID
                    Case 0
                        SendCommand("WDUpdateStatus " & UpDateResult, Fp)
                    Case 1
                        SendCommand("WatchDocUpdate", Fp)
                End Select
            Case "DNTREQSEND"
                SendCommand("ACK_DNTREQSEND", Fp)

        End Select


        ' Case-sensitive exact match.
        If CmdLine = "ExecuteUpdate" Then
            SendCommand("AutoUpdate", Fp)
        End If


        ' Only the first eight characters are tested here; ParseCommandForFileInfo also requires
        ' the colon.
        If Mid(CmdLine, 1, 8) = "FileInfo" Then
            ''FileInfo: FileName=
            Dim Info As FileInfo


            ' On a malformed line the parser logs and leaves through Exit Function, so Info holds
            ' the function's implicit return value rather than the partly filled RetFileInfo.
            Info = ParseCommandForFileInfo(CmdLine)
            DataLenght = Info.FileLenght
            Info = ParseCommandForFileInfo(CmdLine)
            FName = Info.FileName
            WriteLog(4, FName & "[" & DataLenght & "]")

            ' CreateDirectory does nothing when the folder already exists.
            DestPath = System.IO.Path.GetTempPath()
            System.IO.Directory.CreateDirectory(DestPath)

            ''ソケットのファイル受信用設定

            If IsInsideFolder(DestPath, DestPath & "\" & FName) Then
                sender.DownLoadFileName = DestPath & "\" & FName
                sender.DownLoadFilesize = DataLenght
                DownLoadMD5 = Info.MD5_checksum
                ' TransMode 1 switches the socket from line mode to receiving DownLoadFilesize
                ' bytes into DownLoadFileName.
                sender.TransMode = 1
                SendCommand("WatchDocFile info recieved", Fp)
            Else
                WriteLog(4, "The file information are incorrect: file name is outside the download folder " & FName)
            End If
        End If


        ''Recieve 開始要求
        If CmdLine = "FileRecive" Then
            ' A file whose MD5 is not the one FileInfo gave is deleted and, as a failed receive, not
            ' acknowledged.
            If DownLoadMD5 <> "" And LCase(DownLoadMD5) <> New UpDateFile().GetMD5File(sender.DownLoadFileName) Then
                WriteLog(4, "MD5が一致しません " & sender.DownLoadFileName)
                Kill(sender.DownLoadFileName)
            Else
                ' Also reached when DownLoadMD5 is Nothing or "", because VB treats Nothing as
                ' equal to "" and the comparison is then skipped.
                SendCommand("WatchDocUpdate recieved", Fp)
            End If
        End If


        ''ダウンロード終了後の処理
        If CmdLine = "WatchDocUpdate finished" Then
            Dim CmdArgs() As String
            Dim AppName As String
            Dim UpDateXML As String

            CmdArgs = System.Environment.GetCommandLineArgs
            ' Element 0 is the program path. For example, ...\RentaVia864.exe becomes
            ' RENTAVIA864.EXE and selects AgUd864.xml; any unmatched name keeps AgUd832.xml.
            AppName = StrConv(System.IO.Path.GetFileName(CmdArgs(0)), VbStrConv.Uppercase)


            SendCommand("ByeNSessionClose", Fp)

            ' AdjustPath guarantees a trailing backslash, so the folder and file name can be
            ' joined directly.
            DestPath = AdjustPath(System.IO.Path.GetTempPath())
            UpDateXML = "AgUd832.xml"
            If AppName = "RENTAVIA832.EXE" Or AppName = "RENTAVIA832" Then
                UpDateXML = "AgUd832.xml"
            End If
            If AppName = "RENTAVIA864.EXE" Or AppName = "RENTAVIA864" Then
                UpDateXML = "AgUd864.xml"
            End If

            ExecXMLName = DestPath & UpDateXML
            ExecXMLUpdate = 1

        End If
        ''CmdLine=dntdataInfo;
        If Mid(CmdLine, 1, 11) = "DNTDataInfo" Then
            If ParseCommandForDNTDataInfo(CmdLine) = 0 Then

            End If
            SendCommand("ALive", Fp)
        End If
    End Function

    ''' <summary>
    ''' Both paths are normalised by GetFullPath. The result is True only when the target is
    ''' strictly longer than the base and starts with it, ignoring case. The base's trailing
    ''' backslash keeps C:\Temp2\x from counting as inside C:\Temp. Any exception from a malformed
    ''' path returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal BaseFolder As String, ByVal FullName As String) As Boolean
        Try
            Dim BasePath As String = System.IO.Path.GetFullPath(AdjustPath(BaseFolder))
            Dim TargetPath As String = System.IO.Path.GetFullPath(FullName)
            Return TargetPath.Length > BasePath.Length AndAlso _
                TargetPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Layout: an 11-character name, one skipped character at position 12, then 26 triples (letter,
    ''' type, status) from position 13. For example, "DNTDataInfo:A11B20" gives entry 0 = A,1,1 and
    ''' entry 1 = B,2,0. A string of 12 characters or fewer returns -1.
    ''' </summary>
    Private Function ParseCommandForDNTDataInfo(ByVal CommandStr As String) As Integer
        Dim WSendCommand As String
        Dim Cnt As Integer
        Dim ModCom As ExtModComm
        Dim DRet As Integer
        Dim ReturnCode As Integer

        ReturnCode = 0
        '' Cmd39 Command Move 
        '' Cmd size 3 * 26 = 78
        ''   cmd name 11 fix
        If Len(CommandStr) <= 12 Then
            Return -1
        End If

        WSendCommand = Mid(CommandStr, 13)

        ''cmd Param 
        Cnt = 0
        Do
            ' Mid past the end returns "", so a short parameter string leaves the remaining
            ' entries empty.
            DNTBuf(Cnt).DrvLet = Mid(WSendCommand, Cnt * 3 + 1, 1)
            DNTBuf(Cnt).DrvType = Mid(WSendCommand, Cnt * 3 + 2, 1)
            DNTBuf(Cnt).DrvStat = Mid(WSendCommand, Cnt * 3 + 3, 1)
            Cnt = Cnt + 1
        Loop Until Cnt >= 26


        Dim SortSts As Integer
        SortSts = 1

        ' Bubble sort by DrvLet, ascending, repeating passes until one makes no swap. Empty
        ' letters sort before any letter.
        Do
            If SortSts = 0 Then
                Exit Do
            End If
            SortSts = 0
            For Cnt = 0 To 24
                If DNTBuf(Cnt).DrvLet > DNTBuf(Cnt + 1).DrvLet Then
                    Dim work As DNTInfo
                    work = DNTBuf(Cnt)
                    DNTBuf(Cnt) = DNTBuf(Cnt + 1)
                    DNTBuf(Cnt + 1) = work
                    SortSts = 1
                End If
            Next
        Loop


        ' The file is written before the external module is signalled with SendCommandExtMod(256,
        ' 0). DRet is not examined, and ReturnCode stays 0 past this point.
        Call WriteDNTXML()

        ModCom = New ExtModComm()

        DRet = ExtModComm.SendCommandExtMod(256, 0) ''同期


        Return ReturnCode

    End Function


    ''' <summary>
    ''' Overwrites DvcStatus.txt in the program folder with one User element holding 26 Device
    ''' elements, in the sorted DNTBuf order.
    ''' </summary>
    Private Function WriteDNTXML() As Integer


        Dim Cnt As Integer

        Cnt = 0

        Do
            Cnt = Cnt + 1

        Loop Until Cnt >= 26


        ''-----user-----
        Dim LfpWDLog As Integer

        LfpWDLog = FreeFile()
        FileOpen(LfpWDLog, GetAppPath() & "\DvcStatus.txt", OpenMode.Output)

        DNTSetOneLine(LfpWDLog, "<User>" & vbCrLf)
        DNTSetOneLine(LfpWDLog, vbTab & "<Name> DNTUser </Name>" & vbCrLf)

        DNTSetOneLine(LfpWDLog, vbTab & "<Visible> True </Visible>" & vbCrLf)

        ''----device--------
        Dim Work As String
        Dim WMote As String

        Cnt = 0
        Do
            ''dev 1
            DNTSetOneLine(LfpWDLog, vbTab & "<Device>" & vbCrLf)
            Work = "<DriveLetter> " & DNTBuf(Cnt).DrvLet & " </DriveLetter>"
            DNTSetOneLine(LfpWDLog, vbTab & vbTab & Work & vbCrLf)
            Work = "<DevType> " & DNTBuf(Cnt).DrvType & " </DevType>"
            DNTSetOneLine(LfpWDLog, vbTab & vbTab & Work & vbCrLf)

            ' The one-character status string is compared numerically: "1" gives Enable and other
            ' digits give Disable.
            If DNTBuf(Cnt).DrvStat = 1 Then
                WMote = "Enable"
            Else
                WMote = "Disable"
            End If
            Work = "<WriteMode> " & WMote & " </WriteMode>"
            DNTSetOneLine(LfpWDLog, vbTab & vbTab & Work & vbCrLf)
            DNTSetOneLine(LfpWDLog, vbTab & "</Device>" & vbCrLf)
            Cnt = Cnt + 1

        Loop Until Cnt >= 26


        DNTSetOneLine(LfpWDLog, "</User>" & vbCrLf)

        FileClose(LfpWDLog)


    End Function
    ''' <summary>
    ''' Print adds no line break, so each caller appends vbCrLf itself.
    ''' </summary>
    Private Function DNTSetOneLine(ByVal Fp As Integer, ByVal WsStr As String) As Integer

        Print(Fp, WsStr)


    End Function

    ''' <summary>
    ''' Expects "FileInfo:" followed by FileName=, FileLength= and MD5= keys, searched after the
    ''' prefix in any order, each value ending at the next ";". For example,
    ''' "FileInfo:FileName=a.zip;FileLength=1200;MD5=ab12;" gives a.zip, 1200 and ab12.
    ''' </summary>
    Private Function ParseCommandForFileInfo(ByRef command As String) As FileInfo
        Dim FMAXPOS As Short
        Dim FNameStartpos As Short
        Dim FLengthLenght As Short
        Dim RetFileInfo As FileInfo
        ''Parse the command that represent the file info data
        ''collectin the file name,length and md5 signature
        RetFileInfo.FileLenght = 0
        RetFileInfo.FileName = ""
        RetFileInfo.Error_Renamed = True
        If command = "Update finished" Then
            'This is legal command but has not file information
            RetFileInfo.Error_Renamed = False
            'Return case

            Return RetFileInfo
        End If
        Dim work As String
        Dim FName As String
        Dim FLength As String
        Dim MD5 As String
        work = Left(command, Len("FileInfo:"))
        If work <> "FileInfo:" Then
            WriteLog(4, "The file information are incorrect 'FileInfo:' string missing")
            Exit Function
        End If
        ' InStr starts just past "FileInfo:". CShort limits positions to 32767 and overflows on
        ' longer commands.
        FMAXPOS = CShort(InStr(Len("FileInfo:") + 1, command, "FileName="))

        If FMAXPOS = 0 Then
            WriteLog(4, "The file information are incorrect 'FileName=' string missing")
            Exit Function
        End If
        ' Moves from the key's position to the first character of its value.
        FMAXPOS = CShort(FMAXPOS + Len("FileName="))
        FNameStartpos = CShort(CShort(InStr(FMAXPOS, command, ";")))
        If FNameStartpos = 0 Then
            WriteLog(4, "The file information are incorrect: file name not found")
            Exit Function
        End If
        'get the file name
        FName = Mid(command, FMAXPOS, CShort(FNameStartpos - FMAXPOS))


        ''FileLength=d1564678;
        FMAXPOS = CShort(InStr(Len("FileInfo:") + 1, command, "FileLength="))

        If FMAXPOS = 0 Then
            WriteLog(4, "The file information are incorrect 'FileLength=' string missing")
            Exit Function
        End If
        FMAXPOS = CShort(FMAXPOS + Len("FileLength="))
        FLengthLenght = CShort(CShort(InStr(FMAXPOS, command, ";")))
        If FLengthLenght = 0 Then
            WriteLog(4, "The file information are incorrect: file length not found")
            Exit Function
        End If
        'get the file length
        FLength = Mid(command, FMAXPOS, CShort(FLengthLenght - FMAXPOS))

        ' Rejects lengths such as "12a" before conversion. Val then reads the accepted text as a
        ' number.
        If IsNumeric(FLength) = False Then
            WriteLog(4, "The file information are incorrect: file length is not numeric")
            Exit Function
        End If

        ''MD5=u7JX7hjsv68rdb;

        FMAXPOS = CShort(InStr(Len("FileInfo:") + 1, command, "MD5="))

        If FMAXPOS = 0 Then
            WriteLog(4, "The file information are incorrect 'MD5=' string missing")
            Exit Function
        End If
        FMAXPOS = CShort(FMAXPOS + Len("MD5="))
        FLengthLenght = CShort(CShort(InStr(FMAXPOS, command, ";")))
        If FLengthLenght = 0 Then
            WriteLog(4, "The file information are incorrect: MD5 signature not found")
            Exit Function
        End If
        MD5 = Mid(command, FMAXPOS, CShort(FLengthLenght - FMAXPOS))

        ' CInt limits the length to the Integer range.
        RetFileInfo.FileLenght = CInt(Val(FLength))
        RetFileInfo.FileName = FName
        RetFileInfo.MD5_checksum = MD5
        RetFileInfo.Error_Renamed = False
        Return RetFileInfo
    End Function

    ''' <summary>
    ''' Runs at most once while NowUpDateing is 1. It clears NowUD.flg, ignoring any error, then
    ''' runs Execute_UpDate. On success it may rewrite the flag and launch the self-updater. On
    ''' failure it reports FAILED over a new connection. Every path that runs the update ends the
    ''' process with End.
    ''' </summary>
    Private Function UpDateMain(ByVal UpdateXMLName As String)
        Dim Com As ModuleUpDate
        Dim RetVal As Integer

        Com = New ModuleUpDate
        Dim Ret As Integer
        Dim LfpWDLog As Integer

        If NowUpDateing = 1 Then
            ''UpDate中。
        Else
            ''UpDateしてない。1:UpDate中
            NowUpDateing = 1
            WriteLog(4, "アップデートを開始します。 " & UpdateXMLName)
            Try
                Kill(GetAppPath() & "\NowUD.flg")
            Catch ex As Exception
            End Try
            RetVal = 0
            Ret = Com.Execute_UpDate(UpdateXMLName, "")
            WriteLog(4, "アップデート処理を終了。")
            ListenerMode = 3


            If Ret = 0 Then

                ' Only when RebootIPL_UpdateMode is 0 is the flag file recreated, holding the
                ' current time.
                If RebootIPL_UpdateMode = 0 Then
                    LfpWDLog = FreeFile()
                    FileOpen(LfpWDLog, GetAppPath() & "\NowUD.flg", OpenMode.Output)
                    Print(LfpWDLog, DateTime.Now.ToString())
                    FileClose(LfpWDLog)

                End If


                If Com.MySelfUpdatePath <> "" Then
                    ListenerMode = 0

                    MakeMySelfUpdateXML(Com.MySelfUpdatePath, Com.MySelfUpdateName)


                    ' Both paths are quoted so spaces survive. The updater is given the XML that
                    ' MakeMySelfUpdateXML just wrote; Windows path lookup ignores case, so
                    ' MyselfUpdate.xml matches.
                    Shell("""" & GetAppPath() & "\myselfupdate.exe"" """ & GetAppPath() & "\myselfupdate.xml""", AppWinStyle.MinimizedFocus)
                    ListenerMode = 0
                    RetVal = 2
                End If


            Else
                WriteLog(4, Com.Execute_Update_Log)

                ListenerMode = 3
                RetVal = 1
            End If

            ''-----------------

            ExecXMLUpdate = 0

            Select Case RetVal
                Case 0 ''NO PROC

                Case 1 ''FAILED
                    UpDateResult = "FAILED"
                    ' ServerConnect opens a fresh connection. The next HALLO with UQID 0 then gets
                    ' "WDUpdateStatus FAILED".
                    ServerConnect()
                    ' Join blocks until that connection's receive thread ends, so the status
                    ' exchange finishes before End stops the process.
                    iTcpIp.Reve_thread.Join()

                Case 2 ''NO PROC

            End Select

            NowUpDateing = 0
            End


        End If

    End Function

    ''' <summary>
    ''' Builds an UpDateFile that copies SouName from SouPath, with "-MySeflUpDate" on its command
    ''' line. It serialises the result to MyselfUpdate.xml in the program folder for the
    ''' self-updater launched by UpDateMain.
    ''' </summary>
    Private Function MakeMySelfUpdateXML(ByVal SouPath As String, ByVal SouName As String)
        Dim UD As UpDateFile
        Dim SouFile As String

        UD = New UpDateFile

        UD.ModuleName = GetAppName()
        UD.AddSearchPathList("%AppPath%")

        UD.SourceInstallPath = SouPath
        UD.DefaultInstallPath = "%AppPath%"

        SouFile = UD.AdjustPath(SouPath) & UD.AdjustModuleName(SouName)

        Dim II As Integer
        II = UD.AddUpdateFiles(SouFile, "%FoundPath%", SouName, "", 1, "Copy")
        ' The command line is set only when AddUpdateFiles returns an index other than -1.
        If II <> -1 Then

            ''クライアントは上書きＮＧ！！
            UD.ChangeFiles(II).CommandLine = "-MySeflUpDate"
        End If

        XMLOutPutX2(UD, UD.AdjustPath(GetAppPath()) & "\MyselfUpdate.xml")


    End Function

    ''' <summary>
    ''' XmlSerializer writes the object's public fields and properties. FileMode.Create replaces any
    ''' existing file.
    ''' </summary>
    Private Function XMLOutPutX2(ByVal cls As UpDateFile, ByVal FileName As String)
        ''Save object
        Dim xs As New XmlSerializer(GetType(UpDateFile))
        Dim fs As New FileStream(FileName, FileMode.Create)
        xs.Serialize(fs, cls)
        fs.Close()

    End Function

    ''' <summary>
    ''' Writes four "key,value" lines. The Boolean is written as True or False, which CBool in
    ''' ReadConfigFile reads back.
    ''' </summary>
    Private Function WriteConfigFile(ByVal FileName As String) As Integer
        ''---------------------------------
        ' ServerIP,<address>
        ' ServerPort,13
        ' WindowVisible,0
        '---------------------------------

        Dim Fp As Integer

        Fp = FreeFile()
        FileOpen(Fp, FileName, OpenMode.Output)
        PrintLine(Fp, "ServerIP," & Conf.ServerIPAddress)
        PrintLine(Fp, "ServerPort," & Conf.ServerPort)
        PrintLine(Fp, "ListenerPort," & Conf.ListenerPort)
        PrintLine(Fp, "WindowVisible," & Conf.StatusWindowVisible)
        FileClose(Fp)

    End Function

    ''' <summary>
    ''' Reads key and value as two comma-separated Input fields per pass.
    ''' </summary>
    Private Function ReadConfigFile_old(ByVal FileName As String) As Integer
        ''---------------------------------
        ' "ServerIP","172.30.103.19"
        ' "ServerPort",3031
        ' "WindowVisible",0
        '---------------------------------
        If Dir(FileName, vbHidden Or vbSystem Or vbReadOnly) = "" Then
            Return -1
        End If

        Dim Cmd As String
        Dim Fp As Integer
        Dim Params As String
        Dim work As String
        Fp = FreeFile()
        Try
            FileOpen(Fp, FileName, OpenMode.Input)
        Catch ex As Exception
            Return -1
        End Try

        Do While Not EOF(Fp)
            Cmd = ""
            Params = ""
            If Not EOF(Fp) Then
                Input(Fp, Cmd)
            End If
            If Not EOF(Fp) Then
                Input(Fp, Params)
            End If
            work = StrConv(Cmd, VbStrConv.Uppercase)
            If work = "SERVERIP" Then
                Conf.ServerIPAddress = Params
            ElseIf work = "SERVERPORT" Then
                Conf.ServerPort = CInt(Params)
            ElseIf work = "LISTENERPORT" Then
                Conf.ListenerPort = CInt(Params)
            ElseIf work = "WINDOWVISIBLE" Then
                Conf.StatusWindowVisible = CBool(Params)
            ElseIf Cmd <> "" Then
                WriteLog(4, "SYTAREXWdset.cfg Error cmd=" & Cmd & " Param=" & Params)
            End If
        Loop
        FileClose(Fp)

        Return 0

    End Function

    ''' <summary>
    ''' Returns -1 when the file is absent or cannot be opened, otherwise 0. Keys match without
    ''' regard to case, and unknown keys are logged. A non-numeric port or non-Boolean flag makes
    ''' CInt or CBool throw out of this method.
    ''' </summary>
    Public Function ReadConfigFile(ByVal FileName As String) As Integer
        ''---------------------------------
        ' "ServerIP","172.30.103.19"
        ' "ServerPort",3031
        ' "WindowVisible",0
        '---------------------------------
        If System.IO.File.Exists(FileName) = False Then
            Return -1
        End If

        Dim Cmd As String
        Dim Fp As Integer
        Dim Params As String
        Dim work As String
        Fp = FreeFile()
        Try
            FileOpen(Fp, FileName, OpenMode.Input)
        Catch ex As Exception
            Return -1
        End Try

        Do While Not EOF(Fp)
            Cmd = ""
            Params = ""
            If Not EOF(Fp) Then
                Dim buf As String
                ' Input stops at a comma. "ServerPort,3031" first yields "ServerPort" with an
                ' empty parameter, and the value is then read as the next field. "ServerPort=3031"
                ' has no comma, so SplitCmdParam splits it at "=".
                Input(Fp, buf)
                Call SplitCmdParam(buf, Cmd, Params)
            End If
            If Params = "" Then
                If Not EOF(Fp) Then
                    Input(Fp, Params)
                End If

            End If
            WriteLog(4, "SYTAREXWdset.cfg cmd=" & Cmd & " Param=" & Params)
            work = StrConv(Cmd, VbStrConv.Uppercase)
            If work = "SERVERIP" Then
                Conf.ServerIPAddress = Params
            ElseIf work = "SERVERPORT" Then
                Conf.ServerPort = CInt(Params)
            ElseIf work = "LISTENERPORT" Then
                Conf.ListenerPort = CInt(Params)
            ElseIf work = "WINDOWVISIBLE" Then
                Conf.StatusWindowVisible = CBool(Params)
            ElseIf Cmd <> "" Then
                WriteLog(4, "SYTAREXWdset.cfg Error cmd=" & Cmd & " Param=" & Params)
            End If
        Loop
        FileClose(Fp)

        Return 0

    End Function

    ''' <summary>
    ''' Characters before the first "=" or "," go to Cmd and all later characters go to Param. Every
    ''' further "=" or "," is dropped, then both are trimmed. For example, "Port = 30,31" gives Cmd
    ''' "Port" and Param "3031".
    ''' </summary>
    Public Function SplitCmdParam(ByVal CmdLine As String, ByRef Cmd As String, ByRef Param As String)

        Dim So As String
        Dim SearchMode As Integer
        Dim Cnt As Integer
        Cmd = ""
        Param = ""
        SearchMode = 0
        For Cnt = 1 To CmdLine.Length
            So = Mid(CmdLine, Cnt, 1)
            If So = "=" Or So = "," Then
                SearchMode = 1
            Else
                If SearchMode = 0 Then
                    Cmd = Cmd & So
                Else
                    Param = Param & So
                End If
            End If
        Next
        Cmd = Trim(Cmd)
        Param = Trim(Param)
    End Function


#Region " GetAppPath  "
    ''' <summary>
    ''' Folder of the executing assembly, without a trailing backslash; callers add "\".
    ''' </summary>
    Public Function GetAppPath() As String

        Return System.IO.Path.GetDirectoryName( _
System.Reflection.Assembly.GetExecutingAssembly.Location)

    End Function
#End Region

#Region " GetAppName  "
    ''' <summary>
    ''' File name of the executing assembly, including its extension.
    ''' </summary>
    Public Function GetAppName() As String

        Return System.IO.Path.GetFileName( _
System.Reflection.Assembly.GetExecutingAssembly.Location)

    End Function
#End Region

#Region " Adjust_PathName  "
    ''----------------------------------------------------------------
    ''[機能]  Path指定の調整
    ''[引数]  EntPath  : In   調整対象PATH
    ''[戻値]
    ''[備考]  "C:\SYTAREX\Data" --> "C:\SYTAREX\Data\"
    ''----------------------------------------------------------------
    Public Function AdjustPath(ByVal EntPath As String) As String
        Dim LenPath As Integer
        LenPath = Len(EntPath)
        ' An empty path is returned unchanged and does not become "\".
        If LenPath = 0 Then
            Return (EntPath)
        End If
        If Mid$(EntPath, LenPath, 1) <> "\" Then
            EntPath = EntPath & "\"
        End If
        Return (EntPath)
    End Function
#End Region



    ''' <summary>
    ''' The branch depends on OSVersion.getVersion: 1 walks a process snapshot, 2 walks
    ''' EnumProcesses, and any other value returns False. A case-insensitive substring match sets
    ''' Running. On Error Resume Next continues past any failing call.
    ''' </summary>
    Private Function IsRunning_old(ByRef Process As String) As Boolean
        On Error Resume Next

        Dim hProcess As Integer
        Dim ModuleHandles(200) As Integer
        Dim cbNeeded As Integer
        Dim BufSize As Integer
        Dim cb As Integer
        Dim bRet As Integer
        Dim ModuleName As String
        Dim hSnapShot As Integer
        Dim pe As ProcessDEF.PROCESSENTRY32
        Dim HasEntry As Integer
        Dim ProcessModulName As String
        Dim Running As Boolean
        Dim ProcA() As Integer
        Dim ProcessCount As Integer
        Dim cbProcesses As Integer
        Dim ProcNum As Integer

        Running = False

        Select Case OSVersion.getVersion
            Case 1
                hSnapShot = ProcessDEF.CreateToolhelp32Snapshot(ProcessDEF.TH32CS_SNAPPROCESS, 0)
                If hSnapShot = 0 Then
                    Return Running
                End If
                pe.dwSize = Len(pe)
                HasEntry = ProcessDEF.Process32First(hSnapShot, pe)
                Do While HasEntry
                    ProcessModulName = ProcessDEF.StrZToStr(pe.szExeFile)
                    ' Substring match, so a short name such as "Proc" matches every executable
                    ' whose name contains it.
                    If InStr(1, UCase(ProcessModulName), UCase(Process)) > 0 Then
                        Running = True
                    End If
                    HasEntry = ProcessDEF.Process32Next(hSnapShot, pe)
                Loop

                ProcessDEF.CloseHandle(hSnapShot)
                Return Running


            Case 2

                BufSize = 8
                cbProcesses = 96

                ' Doubles the buffer until EnumProcesses returns fewer bytes than it was given.
                ' For example, with 120 bytes of IDs, the 16, 32 and 64-byte buffers come back
                ' full and 128 returns 120, giving 30 processes.
                Do While BufSize <= cbProcesses
                    BufSize = BufSize * 2
                    ReDim ProcA(CInt(BufSize / 4))
                    bRet = ProcessDEF.EnumProcesses(ProcA(1), BufSize, cbProcesses)
                Loop
                ProcessCount = CInt(cbProcesses / 4)

                ' IDs start at index 1 because ProcA(1) was passed as the buffer start.
                For ProcNum = 1 To ProcessCount
                    hProcess = ProcessDEF.OpenProcess(ProcessDEF.PROCESS_QUERY_INFORMATION Or ProcessDEF.PROCESS_VM_READ, 0, ProcA(ProcNum))
                    If hProcess Then
                        bRet = ProcessDEF.EnumProcessModules(hProcess, ModuleHandles(1), 200, cbNeeded)
                        If bRet Then
                            ModuleName = Space(ProcessDEF.MAX_PATH)
                            cb = ProcessDEF.MAX_PATH
                            bRet = ProcessDEF.GetModuleFileNameExA(hProcess, ModuleHandles(1), ModuleName, cb)
                            ' Left keeps only the characters GetModuleFileNameExA wrote, whose
                            ' count it returns, so the padding from Space is not searched.
                            If InStr(1, UCase(Left(ModuleName, bRet)), UCase(Process)) > 0 Then
                                Running = True
                            End If
                        End If
                    End If
                    bRet = ProcessDEF.CloseHandle(hProcess)
                Next
                ' GetModuleFileNameExA (h, lModuls(), strImgPath,1000) Returns File Path
                Return Running

            Case Else

                Return Running

        End Select


    End Function


End Class
