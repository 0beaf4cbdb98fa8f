' Reports this machine's power and logon history to a remote server over TCP and keeps helper
' processes running. At load, a key is taken from the network-adapter info. Past events are read
' from LogOff.dat and StartUp.dat into StartUpSequence. StartConnection then opens a line-based
' session in which PMProtocol answers each server line until the server sends Bye. A one-second
' System.Timers.Timer reconnects after Options.SendCountDown seconds, rewrites LogOff.dat about
' once a minute, and starts or stops other processes it finds through IsRunning. Only one module
' at a time may hold startup.smTCPConnect, which StartConnection claims and releases, and
' startup.smStartLG is set to 1 when loading ends.
Imports System
Imports System.Threading
Imports System.Text
Imports System.Data
Imports System.Net.Sockets
Imports System.Timers
Imports System.Windows.Forms
Imports System.io

Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class LogOnOff
    ''' <summary>
    ''' Values for mode. Nothing in this class assigns mode, so it stays 0 and PMProtocol always
    ''' takes the message-exchange branch with its 100-character limit.
    ''' </summary>
    Private Const PROTOCOL_MESSAGE_EXCHANGE As Short = 0
    Private Const WAITING_FILE As Short = 1
    Private Const FILE_TRANSFER As Short = 2
    Const ServiceName As String = "SYTAREXPowerMonitor"
    Dim mode As Short
    Dim TotalBytesTrasnfered As Integer
    ''' <summary>
    ''' Class-level loop counter used by the For loops in PMProtocol; StartConnection and IsRunning
    ''' declare their own local i instead.
    ''' </summary>
    Dim i As Short
    ''' <summary>
    ''' Time of the last connection attempt. tmrSendInterval_Tick starts a new session once more
    ''' than Options.SendCountDown seconds have passed since it, and WaitGreenLight also reuses it
    ''' as its own start time.
    ''' </summary>
    Dim StartTime As Date
    Dim ConnectionStartTime As Date
    ''' <summary>
    ''' WriteLogOffTime and WriteLogOffInterval pace the LogOff.dat rewrite in the timer: the first
    ''' write comes after more than 1 second, then the interval is raised to 60.
    ''' </summary>
    Dim WriteLogOffTime As Date
    Dim WriteLogOffInterval As Short

    ''' <summary>
    ''' Sent as Operation in the single-record reply to Hallo. StartUp instead sends the whole
    ''' StartUpSequence, UpdateResponse follows an update restart, and OnWork is used once the
    ''' server has confirmed.
    ''' </summary>
    Dim Operation As String
    Dim PerviousState As String
    Dim CmdLineParam As String
    ''' <summary>
    ''' 1-based list of past events with index 0 never filled. Entries 1 to TotalTimeStampLoaded are
    ''' sent to the server, and the last of them is the LogOn added at load time.
    ''' </summary>
    Dim StartUpSequence() As Declares.StartUpInfo
    Dim TotalTimeStampLoaded As Short
    ''' <summary>
    ''' When True, the next timer tick connects at once instead of waiting out SendCountDown; only
    ''' LogOnOff_Load_Old sets it.
    ''' </summary>
    Dim ProgramStarted As Boolean
    Dim ForceUpdate As Boolean
    ''' <summary>
    ''' Last Owner= line saved to Owner.dat, so that an identical repeated message does not rewrite
    ''' the file.
    ''' </summary>
    Dim LastOwnerMessages As String
    Dim NICSArray As NICs_INFO

    Dim NetRead As StreamReader
    Dim BinNetRead As BinaryReader
    ''' <summary>
    ''' NetRead and NetWrite hold the current session's streams, so that SendData, called from
    ''' PMProtocol, can reply on the same connection.
    ''' </summary>
    Dim NetWrite As StreamWriter
    ''' <summary>
    ''' Adapter key sent as Key= in every record; LogOnOff_Load stops before connecting if it is
    ''' empty.
    ''' </summary>
    Dim KeyMacAddress As String
    ''' <summary>
    ''' Keeps the read loop in StartConnection running; PMProtocol clears it when the server sends
    ''' Bye.
    ''' </summary>
    Dim KeepOn As Boolean

    Public tmrConnectionTimeOut As System.Timers.Timer
    Public tmrSendInterval As System.Timers.Timer
    Public Options As Conf

    ''' <summary>
    ''' Log channel number passed to every LogManagement and configuration call in this class.
    ''' </summary>
    Const LogNum As Integer = 1
    ''' <summary>
    ''' Latch so the restart helper is launched once for each appearance of NowUD.flg; it is cleared
    ''' when the flag file is gone.
    ''' </summary>
    Dim ICCWD_ReStartLaunch As Integer

    'ログオン・オフ処理の実装（開始）
    Public Sub LogOnOff_Load()
        ' Sets up the one-second send timer, reads settings, resets the log, gets the adapter key
        ' and loads the event history. It then sends the history at once through StartConnection,
        ' which blocks until the session ends, and only then enables the timer. startup.smStartLG
        ' is set to 1 both on success and on the missing-key exit.
        Dim DummyNIC As NICs_INFO
        Dim DummyNIC_NT As NICs_INFO_NT

        tmrSendInterval = New System.Timers.Timer()
        tmrSendInterval.Enabled = False
        tmrSendInterval.Interval = 1000
        AddHandler tmrSendInterval.Elapsed, AddressOf tmrSendInterval_Tick

        '設定情報の読み込み
        Options = ConfFileManagement.GetConf(LogNum)
        'ログファイルのクリア
        LogManagement.InitLogManagement(LogNum, "LogOnOffMonitor", 10000, 1)

        ''PMの操作用変数の初期化
        StartTime = Now
        WriteLogOffTime = Now
        ForceUpdate = False
        WriteLogOffInterval = 1

        ''NICの情報を取得
        DummyNIC = New NICs_INFO()
        DummyNIC.Init(LogNum)          'NICsの情報を初期化
        LogManagement.WriteLog(LogNum, "End Init NICs Info")
        If DummyNIC.GetKey = "" Then    'NT4ではこの関数は既存の情報を返さない為
            ' Fallback loader that fills the same DummyNIC object, after which the key is checked
            ' again.
            DummyNIC_NT = New NICs_INFO_NT()
            DummyNIC_NT.LoadNIC_Info_NT4(DummyNIC)
            ' With no key at all nothing can be identified to the server, so loading ends without
            ' connecting and without enabling the timer.
            If DummyNIC.GetKey = "" Then
                LogManagement.WriteLog(LogNum, "Cannot get mac address - program aborted")
                startup.smStartLG = 1
                Exit Sub
            End If
        End If
        KeyMacAddress = DummyNIC.GetKey

        '起動・シャットダウン情報が入っているファイルを配列に格納する
        LoadStartUpFiles()

        ' Operation must be StartUp before connecting, so that the Hallo reply sends the full
        ' history loaded just above.
        LogManagement.WriteLog(LogNum, "Send StartUp Info")
        Operation = "StartUp"
        StartConnection()
        LogManagement.WriteLog(LogNum, "tmrSendInterval Enabled")
        ' Enabled only after the first session returns, so no tick overlaps it. The exception is a
        ' timed-out flag wait, where StartConnection enables the timer itself.
        tmrSendInterval.Enabled = True

        startup.smStartLG = 1
    End Sub

    ''' <summary>
    ''' Alternative start-up driven by the command line. -UPDATEOK or -UPDATEFAILED selects the
    ''' UpdateResponse operation and skips loading history; otherwise ProgramStarted makes the first
    ''' timer tick connect. It also creates the connection-timeout timer, ends the whole process
    ''' with End when no adapter key is found, and waits in WaitGreenLight before enabling the send
    ''' timer.
    ''' </summary>
    Public Sub LogOnOff_Load_Old()
        Dim DummyNIC As NICs_INFO
        Dim DummyNIC_NT As NICs_INFO_NT

        ICCWD_ReStartLaunch = 0

        tmrConnectionTimeOut = New System.Timers.Timer()
        tmrConnectionTimeOut.Enabled = False
        tmrConnectionTimeOut.Interval = 1000
        AddHandler tmrConnectionTimeOut.Elapsed, AddressOf tmrConnectionTimeOut_Tick
        tmrSendInterval = New System.Timers.Timer()
        tmrSendInterval.Enabled = False
        tmrSendInterval.Interval = 1000
        AddHandler tmrSendInterval.Elapsed, AddressOf tmrSendInterval_Tick

        '設定情報の読み込み
        Options = ConfFileManagement.GetConf(LogNum)
        'ログファイルのクリア
        LogManagement.InitLogManagement(LogNum, "LogOnOffMonitor", 10000, 1)

        LastOwnerMessages = ""
        ' The command line is trimmed and uppercased, so -updateok also matches; any other value
        ' is cleared to an empty string below.
        CmdLineParam = UCase$(LTrim$(RTrim$(Command())))

        If CmdLineParam <> "-UPDATEOK" And CmdLineParam <> "-UPDATEFAILED" Then
            LogManagement.WriteLog(LogNum, "Normal Startup")
            CmdLineParam = ""
            Operation = "StartUp"
            ProgramStarted = True
        Else
            LogManagement.WriteLog(LogNum, "Startup after autoapdate")
            Operation = "UpdateResponse"
            ' No immediate connect on this path: the update result goes out on the first tick
            ' after SendCountDown seconds.
            ProgramStarted = False
        End If

        ''PMの操作用変数の初期化
        StartTime = Now
        WriteLogOffTime = Now
        ForceUpdate = False
        WriteLogOffInterval = 1

        tmrConnectionTimeOut.Enabled = False
        ''NICの情報を取得
        DummyNIC = New NICs_INFO()
        DummyNIC.Init(LogNum)          'NICsの情報を初期化
        LogManagement.WriteLog(LogNum, "End Init NICs Info")
        If DummyNIC.GetKey = "" Then    'NT4ではこの関数は既存の情報を返さない為
            DummyNIC_NT = New NICs_INFO_NT()
            DummyNIC_NT.LoadNIC_Info_NT4(DummyNIC)
            If DummyNIC.GetKey = "" Then
                LogManagement.WriteLog(LogNum, "Cannot get mac address - program aborted")
                End
            End If
        End If
        KeyMacAddress = DummyNIC.GetKey

        LogManagement.WriteLog(LogNum, "Wait green light")
        WaitGreenLight()
        LogManagement.WriteLog(LogNum, "Green light passed")

        ' After an update restart the history files are not read, so StartUpSequence stays empty
        ' and only the single UpdateResponse record is sent.
        If CmdLineParam = "" Then
            LoadStartUpFiles()
        End If
        LogManagement.WriteLog(LogNum, "tmrSendInterval Enabled")
        tmrSendInterval.Enabled = True

        startup.smStartLG = 1
    End Sub

    'サーバへの接続を開始する
    Private Sub StartConnection()
        ' Runs one complete, blocking session. It waits for the shared connection flag, connects
        ' to Options.RemoteHost and Options.RemotePort, then reads lines and hands each non-empty
        ' one to PMProtocol until KeepOn is cleared. Resetting StartTime here is what restarts the
        ' SendCountDown wait in tmrSendInterval_Tick.
        Dim Result As Integer
        Dim i As Integer
        Dim SvData As String
        Dim Clnt As TcpClient
        Dim NetR As StreamReader
        Dim NetW As StreamWriter

        ConnectionStartTime = Now
        StartTime = Now

        Result = 1
        i = 60
        ' smTCPConnect is shared with other modules so only one of them talks to the server at a
        ' time. This waits about 61 seconds, polling once a second, for it to drop to 0, and
        ' claims it in the same step.
        While System.Threading.Interlocked.CompareExchange(startup.smTCPConnect, 1, 0) <> 0
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1000)        'Wait 1 second
            i -= 1
            If i < 0 Then
                Result = 0
                Exit While
            End If
            startup.WatchDebug(2, "LogOnOff_SM_Wait")
        End While

        ' On timeout the flag was never claimed, so it is not reset here. startup.smStartSIA is
        ' set to 1 and the timer is re-enabled, so a later tick tries again after SendCountDown.
        If Result = 0 Then
            ''アクセス権が時間以内に返されなかった場合はアボート
            startup.smStartSIA = 1
            startup.WatchDebug(2, "LogOnOff_SMTimeOut")
            LogManagement.WriteLog(LogNum, "tmrSendInterval Enabled(SmTimeOut")
            tmrSendInterval.Enabled = True
            Exit Sub
        End If

        ' The wait above claimed the shared connection flag; both the normal path and the Catch path
        ' release it at the end of this procedure.

        startup.WatchDebug(2, "LogOnOff_SendInfo")

        ' Times are reset again, so that the time spent waiting for the flag does not count toward
        ' the connection timeout or the next send countdown.
        ConnectionStartTime = Now
        StartTime = Now
        Clnt = New TcpClient()
        LogManagement.WriteLog(LogNum, "Start Connection")
        Try
            ' 600000 ms, so a silent server can block a single send or read for up to 10 minutes.
            Clnt.SendTimeout = 600000
            Clnt.ReceiveTimeout = 600000

            Clnt.Connect(Options.RemoteHost, Options.RemotePort)
            NetR = New StreamReader(Clnt.GetStream())                                   '受信用のストリームリーダーを作る
            NetW = New StreamWriter(Clnt.GetStream())                                   '　送信用のストリームライターを作る
            NetRead = NetR
            NetWrite = NetW
            KeepOn = True
            ' The loop ends normally only when PMProtocol clears KeepOn after Bye. Any exception
            ' from the connect or from a read, including a timeout, goes to the Catch block, which
            ' logs the could-not-connect message.
            Do
                System.Windows.Forms.Application.DoEvents()                           'イベントキューをチェックする
                System.Threading.Thread.Sleep(100)                                    'Wait  0.1 seconds
                SvData = NetR.ReadLine()                                              '入ったデータを１行単位で切り分けてSvddateに渡す
                If SvData.Length > 0 Then                                             'ヌル以外が来た時の処理
                    PMProtocol(SvData.ToCharArray(), SvData.Length)
                End If
            Loop While (KeepOn = True)
            CloseConnection()
            NetRead.Close()
            NetWrite.Close()
            Clnt.Close()
        Catch ex As Exception
            LogManagement.WriteLog(LogNum, Options.RemoteHost & ":" & CStr(Options.RemotePort) & "に接続出来ませんでした")
            CloseConnection()
            ' Closing is wrapped on its own because, when Connect itself failed, the stream fields
            ' do not belong to this session.
            Try
                Clnt.Close()
                NetRead.Close()
                NetWrite.Close()
            Catch ex2 As Exception
            End Try
        End Try
        LogManagement.WriteLog(LogNum, "End Connection")
        ' Released on both the normal and the Catch path, so other modules waiting on the flag can
        ' proceed.
        startup.smTCPConnect = 0
    End Sub

    ''' <summary>
    ''' Called when a session ends and when the connection timer finds the session too old.
    ''' </summary>
    Private Sub CloseConnection()
    End Sub

    ''' <summary>
    ''' Sends one protocol line. Flush pushes it onto the socket at once, since the exchange is line
    ''' by line. This only works while StartConnection has NetWrite open.
    ''' </summary>
    Private Sub SendData(ByVal data As String)
        NetWrite.WriteLine(data)
        NetWrite.Flush()
        LogManagement.WriteLog(LogNum, "Sending -> " & data)
    End Sub

    'プロトコル関数
    Public Sub PMProtocol(ByVal Buffer() As Char, ByVal bytesTotal As Integer)
        ' Handles one line from the server. Lines over 100 characters are rejected. Characters
        ' with codes 32 to 128 are kept and line feeds are skipped, but any other control
        ' character drops the whole line. The cleaned text is then compared with each known
        ' command in turn, and replies go out through SendData on the open session.
        Dim Tbuffer As String
        Dim StrBuffer() As Byte
        Dim LineField As Integer

        ' The low byte of each character is copied into StrBuffer; the text checks below read
        ' Buffer directly.
        ReDim StrBuffer(bytesTotal - 1)
        For i = 0 To bytesTotal - 1
            StrBuffer(i) = AscW(Buffer(i)) And &HFF
        Next

        If bytesTotal > 100 And mode = PROTOCOL_MESSAGE_EXCHANGE Then
            LogManagement.WriteLog(LogNum, "Malformed command: this program accept strings that are shorter or equals to 100 characters")
            Exit Sub
        End If

        Tbuffer = ""
        If mode = PROTOCOL_MESSAGE_EXCHANGE Then
            For i = 0 To bytesTotal - 1
                ' For example, a tab (9) or a carriage return (13) rejects the line, while a line
                ' feed (10) is simply left out.
                If Asc(Buffer(i)) >= 32 And Asc(Buffer(i)) <= 128 Then
                    Tbuffer &= Buffer(i)
                ElseIf Asc(Buffer(i)) <> 10 Then
                    LogManagement.WriteLog(LogNum, "Recived a malformed command containg a non printable character - ascii code is : " & Str(Asc(Buffer(i))))
                    Tbuffer = ""
                    Exit Sub
                End If
            Next
            LogManagement.WriteLog(LogNum, " 受け取る <- " & Tbuffer)
            ' Hallo opens the exchange. In StartUp mode, every loaded history entry is sent
            ' between a Sending PCInfo line and a StartUp Sequence Finished line; otherwise one
            ' record with the current time is sent.
            If Tbuffer = "Hallo" Then
                '最初の所
                If Operation = "StartUp" Then
                    SendData("Sending PCInfo")
                    For i = 1 To TotalTimeStampLoaded
                        ' Each record carries the adapter key, the entry's time and one of LogOff,
                        ' ShutDown, StartUp, Unknown or LogOn as Operation.
                        SendData("PowerMonitor:Type=10001;Key=" & KeyMacAddress & ";TimeStamp=" & StartUpSequence(i).StrTimeStamp & ";Operation=" & StartUpSequence(i).Operation)
                    Next
                    SendData("StartUp Sequence Finished")
                Else
                    SendData("PowerMonitor:Type=10001;Key=" & KeyMacAddress & ";TimeStamp=" & getTimeStamp() & ";Operation=" & Operation)
                End If
            End If

            If Tbuffer = "Update Retcode Recieved" Then
                CmdLineParam = ""
                Operation = "OnWork"
                SendData("Close connection")
            End If

            ' Once the server confirms the history, both source files are deleted so the same
            ' events are not sent again, and later sessions send OnWork records.
            If Tbuffer = "StartUpSequenceRecorded" Then
                Operation = "OnWork"
                ' Resume Next lets a missing file be passed over, and Err.Number is logged as the
                ' result, 0 when the delete worked. It stays in force for the rest of this call.
                On Error Resume Next
                Kill(VB6.GetPath() & "\Data\StartUp.dat")
                LogManagement.WriteLog(LogNum, "Removing " & VB6.GetPath() & "\Data\StartUp.dat Retcode = " & Str(Err.Number))
                Kill(VB6.GetPath() & "\Data\LogOff.dat")
                LogManagement.WriteLog(LogNum, "Removing " & VB6.GetPath() & "\Data\LogOff.dat Retcode = " & Str(Err.Number))
                SendData("Close connection")
            End If

            If Tbuffer = "StartUpSequenceRecordedForceUpdate" Then
                SendData("Close connection")
            End If

            If Tbuffer = "PowerMonitorUpdateError" Then
                SendData("Close connection")
            End If
            If Tbuffer = "Bye" Then
                KeepOn = False
            End If

            ' Any line containing Owner= is saved whole to Owner.dat, replacing the previous
            ' content, but only when it differs from the last saved line. Close connection is sent
            ' either way.
            If InStr(1, Tbuffer, "Owner=") > 0 Then
                'check to see if the same message has been reached becouse when a job
                'with an uodate has been recived msgbox will be started several times
                If LastOwnerMessages <> Tbuffer Then
                    LastOwnerMessages = Tbuffer
                    On Error Resume Next
                    LineField = FreeFile()
                    FileOpen(LineField, VB6.GetPath() & "\Data\Owner.dat", OpenMode.Output)
                    PrintLine(LineField, Tbuffer)
                    FileClose(LineField)
                End If
                SendData("Close connection")
            End If

            If Tbuffer = "ForceUpdate" Then
                SendData("Close connection")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the current local time as yyyy-MM-dd HH:mm:ss. Str adds a leading space for the sign,
    ''' which is trimmed; then a 0 is prefixed and the last two characters are kept. So month 3
    ''' becomes 03 and month 12 becomes 12.
    ''' </summary>
    Private Function getTimeStamp() As String
        Dim retValue As String
        Dim TempYear As String
        Dim TempMonth As String
        Dim TempDay As String
        Dim TempHour As String
        Dim TempMinutes As String
        Dim TempSec As String

        TempYear = LTrim(RTrim(Str(Year(Now))))
        TempMonth = Right("0" & LTrim(RTrim(Str(Month(Now)))), 2)
        TempDay = Right("0" & LTrim(RTrim(Str(DateAndTime.Day(Now)))), 2)
        TempHour = Right("0" & LTrim(RTrim(Str(Hour(Now)))), 2)
        TempMinutes = Right("0" & LTrim(RTrim(Str(Minute(Now)))), 2)
        TempSec = Right("0" & LTrim(RTrim(Str(Second(Now)))), 2)

        retValue = TempYear & "-" & TempMonth & "-" & TempDay & " " & TempHour & ":" & TempMinutes & ":" & TempSec
        getTimeStamp = retValue
    End Function

    ''' <summary>
    ''' Logs and calls CloseConnection once the connection is older than Options.ConnectionTimeOut
    ''' seconds. DateDiff from Now back to an earlier time is negative, hence Abs.
    ''' </summary>
    Private Sub tmrConnectionTimeOut_Tick(ByVal eventSender As System.Object, ByVal eventArgs As ElapsedEventArgs)
        startup.WatchDebug(2, "LogOnOff_tmrConnectionTimeOut")
        If System.Math.Abs(DateDiff(DateInterval.Second, Now, ConnectionStartTime)) > Options.ConnectionTimeOut Then
            LogManagement.WriteLog(LogNum, "Connection Timed Out")
            CloseConnection()
        End If
    End Sub

    Private Sub tmrSendInterval_Tick(ByVal eventSender As System.Object, ByVal eventArgs As ElapsedEventArgs)
        ' Runs every second on a thread-pool thread. It starts a session when one is due,
        ' refreshes LogOff.dat, and stops this process if the named process is running; otherwise
        ' it relaunches missing helpers. It also reacts to the update flag file. Because
        ' StartConnection blocks, ticks can overlap, and the shared-flag wait inside
        ' StartConnection keeps them from connecting at the same time.
        Dim LogOffFileTimeStamp As Date
        Dim LogOffFileTimeStampS As String
        Dim retcode As Integer

        startup.WatchDebug(3, "LogOnOff_tmrSendInterval")

        If ProgramStarted = True Then 'the program have just been loaded, send the startup info immidiatly
            LogManagement.WriteLog(LogNum, "Send StartUp Info")
            ' Cleared first: later ticks run while this one waits inside StartConnection.
            ProgramStarted = False
            StartConnection()
            Exit Sub
        End If

        ' With a SendCountDown of 300, a session starts on the first tick more than 300 seconds
        ' after StartTime. StartConnection resets StartTime, so the next session comes another 300
        ' seconds later.
        If System.Math.Abs(DateDiff(DateInterval.Second, Now, StartTime)) > Options.SendCountDown Then
            LogManagement.WriteLog(LogNum, "Send TimeStamp")
            StartConnection()
        End If

        If System.Math.Abs(DateDiff(DateInterval.Second, Now, WriteLogOffTime)) > WriteLogOffInterval Then
            WriteLogOffInterval = 60
            WriteLogOffTime = Now
            ' One second is taken off the current time, and the parts are not zero-padded, so 9
            ' seconds is written as 9. The file is overwritten with this single line, and
            ' LoadStartUpFiles reads it back on the next start as a LogOff entry.
            LogOffFileTimeStamp = DateAdd(DateInterval.Second, -1, Now)

            retcode = FreeFile()
            Try
                FileOpen(retcode, VB6.GetPath() & "\Data\LogOff.dat", OpenMode.Output)
                LogOffFileTimeStampS = LTrim(RTrim(Str(Year(LogOffFileTimeStamp)))) & "-" & LTrim(RTrim(Str(Month(LogOffFileTimeStamp)))) & "-" & LTrim(RTrim(Str(DateAndTime.Day(LogOffFileTimeStamp)))) & " " & LTrim(RTrim(Str(Hour(LogOffFileTimeStamp)))) & ":" & LTrim(RTrim(Str(Minute(LogOffFileTimeStamp)))) & ":" & LTrim(RTrim(Str(Second(LogOffFileTimeStamp))))
                PrintLine(retcode, LogOffFileTimeStampS)
                FileClose(retcode)
            Catch ex As Exception
            End Try
        End If

        ' While a process with this name is running, the timer is stopped, the ending job runs and
        ' End terminates the application. Process.Close only releases the Process object and does
        ' not end the process.
        If (IsRunning("RentaViaManProc")) Then        'アップデート中であればShutDown
            tmrSendInterval.Enabled = False
            startup.ProcessEndingJob() 'Sメンテ関連
            LogManagement.WriteLog(LogNum, "指示により、プロセスを強制終了します")
            '再起動シーケンスに入っているのでプロセスをシャットダウン
            Dim pProcess As Process = Process.GetCurrentProcess()
            pProcess.Close()
            LogManagement.WriteLog(LogNum, "プロセス終了")
            End
            '非アップデート中であれば、起動指示を出す
        ElseIf (startup.ExtModRevival = 0) Then

            ' Helpers are relaunched only when startup.ExtModRevival is 0. Paths are wrapped in
            ' double quotes so that folders with spaces work. The first helper is started through
            ' a launcher that receives the target's path as its argument.
            If IsRunning("DevCtl") = False Then
                Call Shell("""" & klib.GetAppPath() & "\NpLaunch.exe"" """ & klib.GetAppPath() & "\DevCtl.exe""", AppWinStyle.NormalFocus, False)
            End If
            If IsRunning("sytarexPwSvr") = False Then
            End If
            If IsRunning("ICCPMon") = False Then
                Call Shell("""" & VB6.GetPath() & "\ICCPMon.exe"" """ & VB6.GetPath() & """", AppWinStyle.MinimizedFocus)
            End If
        End If

        ' The flag file triggers one launch of the restart helper. The latch is set before Shell,
        ' so a failed launch is not retried until the flag file disappears and ICCWD_ReStartLaunch
        ' returns to 0.
        If File.Exists(klib.GetAppPath() & "\NowUD.flg") Then
            LogManagement.WriteLog(LogNum, "アップデート指示を検知しました")
            If IsRunning("VeldeFen") = False Then
                LogManagement.WriteLog(LogNum, "SYTAREXWatchDog再起動プログラムが起動していないので、起動します")
                If (ICCWD_ReStartLaunch = 0) Then
                    ICCWD_ReStartLaunch = 1
                    Try
                        Call Shell("""" & klib.GetAppPath() & "\VeldeFen.exe""", AppWinStyle.MinimizedFocus)
                    Catch ex As Exception
                        LogManagement.WriteLog(LogNum, "SYTAREXWatchDog再起動プログラムを起動出来ませんでした")
                    End Try
                Else
                    LogManagement.WriteLog(LogNum, "SYTAREXWatchDog再起動プログラムの起動要求は既にかかっています。")
                End If
            End If
        Else
            ICCWD_ReStartLaunch = 0
        End If
    End Sub

    Private Sub LoadStartUpFiles()
        ' Fills StartUpSequence from index 1. Each line of LogOff.dat becomes a LogOff entry, each
        ' line of StartUp.dat becomes ShutDown, StartUp or Unknown by its first two characters,
        ' and a final LogOn entry with the current time is appended. A missing or unreadable file
        ' is logged and skipped, so with neither file the list holds only the LogOn entry at index
        ' 1.
        Dim LogOffFromStartUpFileTimeStamp As Date
        Dim retcode As Integer
        Dim countLogOff As Short
        Dim countStartUp As Short
        Dim TempString As String
        Dim LastShutDownLineNumber As Short
        Dim LastStartUpTimestampS As String
        Dim LastShutDownTimestampS As String

        LogManagement.WriteLog(LogNum, "LogOnOff情報を取得します")

        countLogOff = 0
        LastShutDownLineNumber = 0
        ' These 1900 defaults are never parsed: the adjustment at the end runs only when both a
        ' LogOff entry and an SD line were found.
        LastStartUpTimestampS = "1900-01-01 00:00:00"
        LastShutDownTimestampS = "1900-01-01 00:00:00"
        countStartUp = 1
        On Error GoTo ErrorPointLogOff
        retcode = FreeFile()
        FileOpen(retcode, VB6.GetPath() & "\Data\LogOff.dat", OpenMode.Input)
        Do While Not EOF(retcode)
            TempString = LineInput(retcode)
            ReDim Preserve StartUpSequence(countStartUp)
            StartUpSequence(countStartUp).Operation = "LogOff"
            StartUpSequence(countStartUp).StrTimeStamp = LTrim$(RTrim$(TempString))
            ' countLogOff ends as the index of the last LogOff line, and LastStartUpTimestampS
            ' holds that line's time.
            countLogOff = countStartUp
            LastStartUpTimestampS = StartUpSequence(countStartUp).StrTimeStamp
            countStartUp = countStartUp + 1
        Loop
        FileClose(retcode)

        GoTo DoneLogOff
ErrorPointLogOff:
        LogManagement.WriteLog(LogNum, "Error reading LogOff file: " & Err.Description)
        Resume DoneLogOff
DoneLogOff:
        On Error GoTo ErrorPointi
        retcode = FreeFile()
        FileOpen(retcode, VB6.GetPath() & "\Data\StartUp.dat", OpenMode.Input)
        Do While Not EOF(retcode)
            TempString = LineInput(retcode)
            ReDim Preserve StartUpSequence(countStartUp)
            ' Lines are SD or SU followed by a time; the two-character prefix is cut off and the
            ' rest trimmed. Only the first SD line is remembered for the adjustment below.
            Select Case Left(TempString, 2)
                Case "SD" 'Shut down
                    StartUpSequence(countStartUp).Operation = "ShutDown"
                    If LastShutDownLineNumber = 0 Then
                        LastShutDownLineNumber = countStartUp
                        LastShutDownTimestampS = LTrim$(RTrim$(Right(TempString, Len(TempString) - 2)))
                    End If
                Case "SU" 'Start up
                    StartUpSequence(countStartUp).Operation = "StartUp"
                Case Else '.. Error
                    StartUpSequence(countStartUp).Operation = "Unknown"
            End Select
            StartUpSequence(countStartUp).StrTimeStamp = LTrim$(RTrim$(Right(TempString, Len(TempString) - 2)))
            countStartUp = countStartUp + 1
        Loop
        FileClose(retcode)

        GoTo DoneStartUp
ErrorPointi:
        LogManagement.WriteLog(LogNum, "Error reading StartUp file: " & Err.Description)
DoneStartUp:
        'add logon
        ReDim Preserve StartUpSequence(countStartUp)
        StartUpSequence(countStartUp).Operation = "LogOn"
        StartUpSequence(countStartUp).StrTimeStamp = getTimeStamp()
        ' TotalTimeStampLoaded is the last used index, so the Hallo loop from 1 up to it sends
        ' every entry, including this LogOn.
        TotalTimeStampLoaded = countStartUp

        ' If the remembered shutdown is 1 to 60 seconds earlier than the last LogOff time, the
        ' shutdown is moved to 1 second after it. Example: LogOff 10:00:30 and shutdown 10:00:10
        ' give -20, so the shutdown becomes 10:00:31 and the log reports 21 seconds. A larger gap,
        ' or a shutdown at or after the LogOff time, is left unchanged.
        If countLogOff <> 0 And LastShutDownLineNumber <> 0 Then
            Dim DifferenceAmongLastStartUpAndLastShutDown As Integer
            DifferenceAmongLastStartUpAndLastShutDown = DateDiff(DateInterval.Second, CDate(LastStartUpTimestampS), CDate(LastShutDownTimestampS))
            If DifferenceAmongLastStartUpAndLastShutDown < 0 And DifferenceAmongLastStartUpAndLastShutDown >= -60 Then
                LogOffFromStartUpFileTimeStamp = DateAdd(DateInterval.Second, 1, CDate(LastStartUpTimestampS))
                '移動時間があり得ない場合にのみ、起動時間->停止時間の書き換え処理
                StartUpSequence(LastShutDownLineNumber).StrTimeStamp = LTrim$(RTrim$(Str(Year(LogOffFromStartUpFileTimeStamp)))) & "-" & LTrim$(RTrim$(Str(Month(LogOffFromStartUpFileTimeStamp)))) & "-" & LTrim$(RTrim$(Str(DateAndTime.Day(LogOffFromStartUpFileTimeStamp)))) & " " & LTrim$(RTrim$(Str(Hour(LogOffFromStartUpFileTimeStamp)))) & ":" & LTrim$(RTrim$(Str(Minute(LogOffFromStartUpFileTimeStamp)))) & ":" & LTrim$(RTrim$(Str(Second(LogOffFromStartUpFileTimeStamp))))
                LogManagement.WriteLog(LogNum, "Adjusting the shutdown time of " & Str(System.Math.Abs(DifferenceAmongLastStartUpAndLastShutDown) + 1) & " seconds")
            End If
        End If
    End Sub

    'プロセスが動作中であればTrue、非動作であればFalseを返す
    'メモリ検索形式のモジュール
    'm_IsRunning.bas/IsRunning
    '名前の比較は大文字小文字の区別はしない
    '要求されたモジュール名の一部が一致していればTrueを返す
    '入力【Process】：調査したいプログラムのファイル名
    '戻り【IsRunning】：動作中のプロセスの内どれか一つでも合致した場合返る
    Private Function IsRunning(ByRef Process As String) As Boolean
        ' Resume Next lets any failing call simply continue. getVersion selects the listing
        ' method: 1 walks a Toolhelp snapshot, 2 uses the process-ID list from EnumProcesses, and
        ' any other value returns False.
        On Error Resume Next
        Dim i As Integer
        Dim lLenB As Integer
        Dim lCodeB As Integer
        Dim lpCodeB As Integer
        Dim rc As Integer
        ' 返り値
        Dim rk As Integer
        Dim lphModule(200) As Integer
        ' モジュールのハンドル
        Dim lpExeName As String
        ' モジュールのファイル名
        Dim nSize As Integer
        'lpExeNameの長さ
        Dim cbNeeded As Integer
        '配列のサイズを返すための整数
        Dim hProcess As Integer
        Dim hSnapShot As Integer
        Dim uProcess As ProcessDEF.PROCESSENTRY32
        Dim rAry() As Integer
        Dim result As Boolean
        result = False

        Select Case OSVersion.getVersion()

            Case 1
                hSnapShot = ProcessDEF.CreateToolhelp32Snapshot(ProcessDEF.TH32CS_SNAPPROCESS, 0)
                If hSnapShot = 0 Then
                    Return result
                End If
                ' dwSize must hold the structure size before Process32First is called, or the call
                ' fails.
                uProcess.dwSize = Len(uProcess)
                rc = ProcessDEF.Process32First(hSnapShot, uProcess)
                Do While rc <> 0
                    Dim ExeName As String = ProcessDEF.StrZToStr(uProcess.szExeFile)
                    ' Every process is checked even after a match; result only ever changes from
                    ' False to True.
                    If InStr(1, UCase(ExeName), UCase(Process)) > 0 Then
                        result = True
                    End If
                    rc = ProcessDEF.Process32Next(hSnapShot, uProcess)
                Loop
                ProcessDEF.CloseHandle(hSnapShot)
                Return result
            Case 2
                ''->第1段階(プロセスIDのバッファ枠取得)
                lLenB = 8
                lCodeB = 96
                While (lLenB <= lCodeB)
                    lLenB = lLenB * 2
                    ReDim rAry(lLenB / 4)
                    rk = ProcessDEF.EnumProcesses(rAry(1), lLenB, lCodeB)
                End While
                ''->ここまで第1段階
                ''->第2段階ルーチン(実処理)
                lpCodeB = (lCodeB / 4)
                For i = 1 To lpCodeB
                    ''->調べたいプロセスが存在すればメモリに呼び出す
                    hProcess = ProcessDEF.OpenProcess(ProcessDEF.PROCESS_QUERY_INFORMATION Or ProcessDEF.PROCESS_VM_READ, 0, rAry(i))

                    If (hProcess <> 0) Then
                        ' The first module handle is the process's executable, whose path is read
                        ' next. rk is the number of characters copied, so only that part of the
                        ' space-padded buffer is compared.
                        rk = ProcessDEF.EnumProcessModules(hProcess, lphModule(1), 200, cbNeeded)
                        If (rk <> 0) Then
                            lpExeName = Space(ProcessDEF.MAX_PATH)
                            nSize = ProcessDEF.MAX_PATH
                            rk = ProcessDEF.GetModuleFileNameExA(hProcess, lphModule(1), lpExeName, nSize)
                            If InStr(1, UCase(Left(lpExeName, rk)), UCase(Process)) > 0 Then
                                result = True
                            End If
                        End If
                    End If

                    rk = ProcessDEF.CloseHandle(hProcess)
                Next i

                Return result
            Case Else
                Return result

        End Select
    End Function

    Private Sub WaitGreenLight()
        ' Polls startup.smFileWrite every half second for up to 60 seconds and returns as soon as
        ' it is nonzero. Either way it only logs the outcome, so start-up is never held longer
        ' than that; -NOWAIT in CmdLineParam skips the wait entirely.
        Dim GreenLight As Boolean
        Dim elapsed As Integer

        If CmdLineParam = "-NOWAIT" Then Exit Sub

        GreenLight = False
        StartTime = Now
        Do
            System.Windows.Forms.Application.DoEvents()  'Refresh this object
            System.Threading.Thread.Sleep(500)        'Wait 0.5 seconds
            elapsed = System.Math.Abs(DateDiff(DateInterval.Second, Now, StartTime))
            If startup.smFileWrite <> 0 Then
                GreenLight = True
            End If
        Loop While GreenLight = False And elapsed < 60

        If GreenLight = True Then
            LogManagement.WriteLog(LogNum, "PowerOnOffの起動を確認しました")
        Else
            LogManagement.WriteLog(LogNum, "PowerOnOffが正常動作していません")
        End If
    End Sub


End Class
