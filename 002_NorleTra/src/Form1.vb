''' <summary>
''' Runs once as a hidden, minimized form that finishes a maintenance task for the agent and then
''' ends the process. Main_Job picks the task from the name of the running executable. The uninstall
''' names stop the agent and clear its registration, and the install names register it. The IPL
''' names reinstall from a staged folder and report SUCCESS or FAILED to a server. Any other name
''' writes NowUD.flg and runs an update chosen by OS family and detected agent version. Reporting
''' goes through ServerConnect, whose TCPIP events reach TcpIpEventHandler and CmdDecode_n_Instruct.
''' These reply with UpDateResult, so Conf and UpDateResult must be set before ServerConnect is
''' called.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Connection created fresh by each ServerConnect call; its Receive event drives the replies
    ''' sent to the server.
    ''' </summary>
    Private iTcpIp As TCPIP
    Private iTcpIpListener As TCPIP
    ''' <summary>
    ''' Counts "ALive" messages seen by TcpIpEventHandler; those messages are counted instead of
    ''' logged.
    ''' </summary>
    Private ALCnt As Integer
    Private ExecXMLName As String
    ''' <summary>
    ''' Error flag for the uninstall path: 0 while the termination program started and ended as
    ''' expected, 1 after any failure.
    ''' </summary>
    Private ExecXMLUpdate As Integer
    Private ListenerMode As Integer
    ''' <summary>
    ''' Server settings; each path that reports to the server first fills it from the CF_ defaults
    ''' and then lets ReadConfigFile override them.
    ''' </summary>
    Private Conf As Config
    ''' <summary>
    ''' Looked up in klib.GetAppPath(); when the file is absent, the CF_ defaults below stay in
    ''' effect.
    ''' </summary>
    Private Const ConfFile As String = "ICCWDSet.cfg"
    Private Const CF_ServerIP As String = "172.29.1.210"
    Private Const CF_ServerPort As Integer = 3031
    Private Const CF_ListenerPort As Integer = 3032
    Private Const CF_StatusWindowVisible As Boolean = False
    ''' <summary>
    ''' Status text that CmdDecode_n_Instruct sends back for HALLO; it must hold SUCCESS or FAILED
    ''' before ServerConnect starts.
    ''' </summary>
    Private UpDateResult As String
    ''' <summary>
    ''' Re-entry guard for UpDateMain: 1 while a file copy runs, 0 otherwise.
    ''' </summary>
    Private NowUpDateing As Integer
    Private Const LogNum As Integer = 1

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Hides the form, runs the whole job synchronously on the UI thread, and then ends the process
    ''' with End, whatever Main_Job did, so the form is never shown.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Minimized
        NowUpDateing = 0
        Me.Visible = False
        ' Pumps pending window messages so the minimize and hide take effect before the long
        ' blocking work starts.
        Application.DoEvents()

        ' The timer ticks only while the UI thread pumps messages, that is, inside the
        ' Application.DoEvents calls made during the job.
        Me.Timer1.Interval = 1000
        Me.Timer1.Enabled = True

        ' Main_Job later sets this to 1, 2, 3 or 4 according to the branch it takes.
        PgDousaMode = 0

        Main_Job()
        End
    End Sub


    ''' <summary>
    ''' Sets DisplayName in each of two uninstall keys to RegValue, but only in a key whose
    ''' DisplayName could be read and is not empty, so keys that do not exist are left alone. Write
    ''' failures are ignored.
    ''' </summary>
    Private Sub Rename_UninstallName()
        Dim RegValue As String
        Dim IPath As String
        Dim err As Integer
        Dim DispName As String

        '
        '    アンインストール名を元に戻す
        '    HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall
        '    キーの DisplayName をパソコン警備隊 エージェントに変更
        '
        RegValue = "パソコン警備隊 エージェント"

        '
        '2.1.1
        '
        err = 0
        IPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊 -Ver2.1"
        Try
            ' A read that throws sets err to 1, which skips the write for this key.
            ReadRegistry(Microsoft.Win32.Registry.LocalMachine, IPath, "DisplayName", DispName)
        Catch e As Exception
            err = 1
        End Try
        ' A DispName that is still Nothing compares equal to "" in Visual Basic, so an unset value
        ' also skips the write.
        If err = 0 And DispName <> "" Then
            Try
                WriteRegistry(Microsoft.Win32.Registry.LocalMachine, IPath, "DisplayName", RegValue)
            Catch e As Exception
            End Try
        End If

        '
        '2.2.X
        '
        err = 0
        ' Same read-then-write check for the second uninstall key; err is reset first so a failure
        ' on the first key has no effect here.
        IPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊 -Ver2.2"
        Try
            ReadRegistry(Microsoft.Win32.Registry.LocalMachine, IPath, "DisplayName", DispName)
        Catch e As Exception
            err = 1
        End Try
        If err = 0 And DispName <> "" Then
            Try
                WriteRegistry(Microsoft.Win32.Registry.LocalMachine, IPath, "DisplayName", RegValue)
            Catch e As Exception
            End Try
        End If

    End Sub

    '経過を表示するためのコードを書く場所はないけども、
    'Doevents処理が必要かと思って作成
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '経過を表示するためのコードを書く場所はないけども、
        'Doevents処理が必要かと思って作成
        Application.DoEvents()
    End Sub

    'メインジョブ
    '  IPLにより起動された場合は、アンインストール処理 及び インストール処理
    '  アップデートにより起動された場合は、NowUD.flgの作成＆スクリプトを対象にしたアンインストール処理&インストール処理
    '
    Private Sub Main_Job()
        ' Dispatches on the executable name. The uninstall names only act when given
        ' /UnInstallOperation, the install names register and exit, the IPL names reinstall and
        ' report to the server, and every other name runs the update path.
        Dim fno As Integer
        Dim WDPath As String
        Dim AgentVer As Integer
        Dim MyPath, FName As String
        Dim rc As Integer
        Dim ErrMsg As String
        Dim ExecCommandName As String
        Dim ExecXML As Boolean
        Dim CmdLine() As String
        Dim ExecName As String
        Dim FlgNo As Integer

        AgentVer = 0
        ' Agent version comes first from the watchdog next to this program; see CheckWDVer for the
        ' 0, 200, 204 and 210 codes.
        WDPath = GetAppPath_init() + "\SYTAREXWatchDog.exe"
        AgentVer = CheckWDVer(WDPath)


        MyPath = GetAppPath_init()
        MyAppPath = GetAppPath_init()

        ' Only when nothing was detected next to this program does it try the fixed install
        ' folder, and MyPath and MyAppPath move there only if that check finds something.
        If AgentVer = 0 Then
            WDPath = "C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe"
            AgentVer = CheckWDVer(WDPath)
            If AgentVer <> 0 Then
                MyPath = "C:\Program Files\SYTAREXAgent2"
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If

        ' Logging is set up here, before the first WriteLog call below.
        Call LogManagement.InitLogManagement(1, "UpDate", 5000, 1)

        CmdLine = System.Environment.GetCommandLineArgs()

        ' Upper-casing the file name of argument 0 makes the name checks case-insensitive, and
        ' each name is accepted with or without .EXE.
        ExecName = StrConv(IO.Path.GetFileName(CmdLine(0)), VbStrConv.Uppercase)

        If ExecName = "ICCUNINSTALL.EXE" Or ExecName = "ICCUNINSTALL" Or _
             ExecName = "ICCUNINSTALLV.EXE" Or ExecName = "ICCUNINSTALLV" Or _
             ExecName = "ICCUNINSTALL64.EXE" Or ExecName = "ICCUNINSTALL64" Then
            ' Starts True, so a plain launch under an uninstall name does nothing. Only a first
            ' argument that trims to exactly "/UnInstallOperation" sets it to False and enables
            ' the uninstall.
            ExecXML = True
            'Agent停止、アンインストール
            If UBound(CmdLine) >= 1 Then
                If Trim(CmdLine(1)) = "/UnInstallOperation" Then
                    ExecXML = False
                End If
            End If

            If ExecXML = False Then
                ExecXMLUpdate = 0
                ' Launches the termination program and waits up to 60 seconds for it to appear. A
                ' return of 1 from WaitWithStartUp is treated as not started and sets the error
                ' flag.
                If System.IO.File.Exists(klib.GetAppPath & "\SYTAREXAnuKKros.exe") = True Then
                    ExecCommandName = """" & klib.GetAppPath & "\SYTAREXAnuKKros.exe"""
                    Call Shell(ExecCommandName, AppWinStyle.MinimizedFocus)
                    If Setting.WaitWithStartUp("SYTAREXAnuKKros", 60) = 1 Then        '起動されていない
                        fno = LogManagement.WriteLog(1, "終了プログラムが起動していません")
                        ExecXMLUpdate = 1       'エラーに設定
                    End If
                Else
                    fno = LogManagement.WriteLog(1, "終了プログラムが見つかりません")
                    ExecXMLUpdate = 1       'エラーに設定
                End If

                ' The wait for the termination program to end runs only when it started; 120
                ' seconds are allowed.
                If ExecXMLUpdate = 0 Then
                    If Setting.WaitWithTimeOut("SYTAREXAnuKKros", 120) = 1 Then
                        fno = LogManagement.WriteLog(1, "終了プログラムが終了しません")
                        ExecXMLUpdate = 1       'エラーに設定
                    Else
                        fno = LogManagement.WriteLog(1, "終了プログラムの停止を確認")
                    End If
                End If

                ' The error flag only decides whether the end-wait ran. StopAgent and CleanReg
                ' below run in either case.
                fno = LogManagement.WriteLog(1, "アンインストール処理開始")

                'WatchDog停止
                Call StopAgent()

                'アンインストール処理
                PgDousaMode = 2     'アンインストール中
                ' Here only rc = 0 counts as success. Any other code, including 9, shows the
                ' WriteErrLogCR text in a message box and stops.
                rc = Setting.CleanReg(AgentVer)
                ErrMsg = WriteErrLogCR(rc)

                If rc <> 0 Then
                    MsgBox("アンインストールに失敗しました。" + vbCrLf + ErrMsg)
                    Exit Sub
                End If
            End If

        ElseIf ExecName = "ICCINSTALL.EXE" Or ExecName = "ICCINSTALL" Then

            'サービス登録
            PgDousaMode = 1     'インストール中
            ' The install path registers, logs the SetReg result and returns; nothing is reported
            ' to the server.
            rc = SetReg(AgentVer)
            Call WriteErrLogSR(rc)
            Exit Sub

        Else
            If ExecName = "ICCIPL.EXE" Or ExecName = "ICCIPL" Then
                PgDousaMode = 4     '再インストール中

                'サーバへの通知を行う。AlnoNoの起動前なら、通知できない。
                'ならば、ここで行う

                fno = LogManagement.WriteLog(1, "ICCIPL起動")

                'ICCCOMの初期設定を読み込む
                Conf = New Config
                ' CF_ defaults first, then any values found in the config file next to this
                ' program.
                Conf.ServerIPAddress = CF_ServerIP
                Conf.ServerPort = CF_ServerPort
                Conf.ListenerPort = CF_ListenerPort
                Conf.StatusWindowVisible = CF_StatusWindowVisible
                If System.IO.File.Exists(klib.GetAppPath() & "\" & ConfFile) Then
                    ReadConfigFile(klib.GetAppPath() & "\" & ConfFile)
                End If


                fno = LogManagement.WriteLog(1, "エージェントバージョン:" & AgentVer.ToString)        'ログ

                fno = LogManagement.WriteLog(1, "エージェントパス:" & MyPath)        'ログ

                fno = LogManagement.WriteLog(1, "通知用サーバ、ポート:" & Conf.ServerIPAddress.ToString & " " & Conf.ServerPort.ToString)        'ログ

                ' The temp folder path is used as a prefix to which file names are appended
                ' directly.
                FName = AdjustPath(System.IO.Path.GetTempPath)
                fno = LogManagement.WriteLog(1, "設定ファイルフォルダ:" & FName)


                Application.DoEvents()

                'ここから上書き処理
                Dim AllCleanKey As Integer
                ' AllCleanKey2 is set to 1 so the block below always runs; later it holds the
                ' SetReg result.
                Dim AllCleanKey2 As Integer

                AllCleanKey = 0
                Dim RegistSuccess As Integer

                AllCleanKey2 = 1

                If AllCleanKey2 = 1 Then
                    fno = LogManagement.WriteLog(1, "設定変更処理 WinNT系 8x.以上")        'ログ

                    'サービスの起動を最大300秒待つ
                    '
                    '   この時点で起動されている可能性あり、
                    'なので、終了していないのはエラーとしない。
                    'VeldeFen.exeの起動確認中に起動中になればOKなのだ、
                    '
                    If Setting.WaitWithTimeOut("AlnoNo", 300) = 1 Then
                        fno = LogManagement.WriteLog(1, "ログ送信プログラムが終了していません")                    'ログ
                    Else
                        fno = LogManagement.WriteLog(1, "ログ送信プログラム起動なし")
                    End If

                    'アンインストール処理
                    AllCleanKey = CleanReg(AgentVer)
                    WriteErrLogCR(AllCleanKey)

                    If AllCleanKey = 0 Or AllCleanKey = 9 Then
                        ' The staged files in the sibling UPDATE\Operation64 folder are copied
                        ' into the application folder before SetReg, so the registration sees the
                        ' new files.
                        WDPath = klib.GetAppPath() & "\..\UPDATE\Operation64\"
                        MyPath = klib.GetAppPath() & "\"
                        CopyDirectory(WDPath, MyPath, True)

                        ' Only SetReg = 0 leads to flag removal and the server report. Any other
                        ' code drops out of the block and the job ends without reporting.
                        AllCleanKey2 = SetReg(AgentVer)
                        WriteErrLogSR(AllCleanKey2)

                        If AllCleanKey2 = 0 Then

                            RegistSuccess = 1

                            UpdateCryptOption()

                            fno = LogManagement.WriteLog(1, "アップデートモード解除")        'ログ

                            Dim FreePort As Integer
                            Dim RetryUD As Boolean

                            ' Retry budget for deleting NowUD.flg. Each failure logs the counter,
                            ' sleeps 500 ms and decrements it, and the loop gives up once it falls
                            ' below 0. Starting at 5, that allows six failed attempts, about three
                            ' seconds.
                            FreePort = 5
                            RetryUD = False

                            If System.IO.File.Exists(klib.GetAppPath() & "\" & "NowUD.flg") = True Then
                                While RetryUD = False
                                    Try
                                        Kill(klib.GetAppPath() & "\" & "NowUD.flg")
                                        RetryUD = True
                                    Catch ex As Exception
                                        fno = LogManagement.WriteLog(1, "アップデートモード解除に失敗しました" & FreePort.ToString)        'ログ
                                        System.Threading.Thread.Sleep(500)
                                        FreePort = FreePort - 1
                                        If FreePort < 0 Then
                                            RetryUD = True
                                        End If
                                    End Try
                                End While
                            Else
                                fno = LogManagement.WriteLog(1, "アップデートモードは解除されています")        'ログ
                            End If

                            fno = LogManagement.WriteLog(1, "サーバへの通知処理")        'ログ

                            Dim MacAddr As String
                            ' An empty key MAC leaves MacAddr empty, so the result is then just
                            ' "SUCCESS"; otherwise it becomes, for example,
                            ' "SUCCESS:MAC=00-11-22-33-44-55;".
                            MacAddr = GetKeyMacAddr()
                            If MacAddr <> "" Then
                                MacAddr = ":MAC=" & MacAddr & ";"
                            End If
                            If RegistSuccess = 1 Then
                                ' UpDateResult is set before ServerConnect because the HALLO reply
                                ' sent during that connection reads it.
                                UpDateResult = "SUCCESS" & MacAddr
                                Call ServerConnect()

                                'アンインストール名を元に戻す
                                Rename_UninstallName()

                            Else
                                UpDateResult = "FAILED" & MacAddr
                                Call ServerConnect()
                            End If
                            Exit Sub
                        End If
                    End If


                End If

            Else
                ' Update path: it marks the update as in progress, logs the setup, and then
                ' branches on the OS family from klib.getVersion and on AgentVer.
                PgDousaMode = 3     'アップデート中

                'ICCCOMの初期設定を読み込む
                Conf = New Config
                Conf.ServerIPAddress = CF_ServerIP
                Conf.ServerPort = CF_ServerPort
                Conf.ListenerPort = CF_ListenerPort
                Conf.StatusWindowVisible = CF_StatusWindowVisible
                If System.IO.File.Exists(klib.GetAppPath() & "\" & ConfFile) Then
                    ReadConfigFile(klib.GetAppPath() & "\" & ConfFile)
                End If

                'アップデート指示フラグを書き込む
                FlgNo = FreeFile()
                ' NowUD.flg holds the current timestamp and marks the update as running; the IPL
                ' path and Main_Job_DelCrypt delete it. A write failure is only logged.
                Try
                    FileOpen(FlgNo, klib.GetAppPath() & "\" & "NowUD.flg", OpenMode.Output)
                    Print(FlgNo, DateTime.Now.ToString)
                    FileClose(FlgNo)
                Catch ex As Exception
                    fno = LogManagement.WriteLog(1, "アップデート指示フラグ書込みに失敗しました " & klib.GetAppPath() & "\" & "NowUD.flg")        'ログ
                End Try

                fno = LogManagement.WriteLog(1, "エージェントバージョン:" & AgentVer.ToString)        'ログ

                fno = LogManagement.WriteLog(1, "エージェントパス:" & MyPath)        'ログ

                fno = LogManagement.WriteLog(1, "通知用サーバ、ポート:" & Conf.ServerIPAddress.ToString & " " & Conf.ServerPort.ToString)        'ログ

                FName = AdjustPath(System.IO.Path.GetTempPath)
                fno = LogManagement.WriteLog(1, "設定ファイルフォルダ:" & FName)

                Application.DoEvents()

                ' A return of 1 selects the branches that log as the 9x family; every other value
                ' uses the NT branches.
                If klib.getVersion() = 1 Then
                    Select Case AgentVer
                        ' Versions 200 and 204 stop the agent directly. They require CleanReg = 0
                        ' (9 is not accepted here) before copying from AgUd2.XML in the temp
                        ' folder and re-registering.
                        Case 200, 204
                            fno = LogManagement.WriteLog(1, "設定変更処理 Win9x系 2.0.X")        'ログ
                            Call StopAgent()
                            rc = CleanReg(AgentVer)
                            WriteErrLogCR(rc)
                            If rc = 0 Then
                                If System.IO.File.Exists(FName & "AgUd2.XML") Then
                                    UpDateMain(FName & "AgUd2.XML")
                                    rc = SetReg(AgentVer)
                                    WriteErrLogSR(rc)
                                    If rc = 0 Then
                                        fno = LogManagement.WriteLog(1, "SYTAREXPkUSA.exeを起動します")        'ログ
                                        ' SYTAREXPkUSA.exe is started only on this path, and only
                                        ' after SetReg returns 0.
                                        Call Shell("""" & klib.GetAppPath() & "\SYTAREXPkUSA.exe""", AppWinStyle.MinimizedFocus)
                                    End If
                                Else
                                    fno = LogManagement.WriteLog(1, "設定ファイルがありません " & FName & "AgUd2.XML")        'ログ
                                End If
                            End If

                        ' Version 210 does not call StopAgent. It waits for AlnoNo to end and
                        ' VeldeFen to start, runs the termination program and waits for it to end,
                        ' and only then runs CleanReg.
                        Case 210
                            fno = LogManagement.WriteLog(1, "設定変更処理 Win9x系 2.1.X ～ 3.0.X")        'ログ
                            If Setting.WaitWithTimeOut("AlnoNo", 300) = 1 Then
                                fno = LogManagement.WriteLog(1, "ログ送信プログラムが終了していません")        'ログ
                            Else
                                fno = LogManagement.WriteLog(1, "ログ送信プログラム起動なし")
                            End If

                            ' The update stops here if VeldeFen has not started within 60
                            ' seconds.
                            If Setting.WaitWithStartUp("VeldeFen", 60) = 1 Then
                                fno = LogManagement.WriteLog(1, "再起動用のプログラムが起動していません")        'ログ
                                Exit Sub
                            End If
                            fno = LogManagement.WriteLog(1, "再起動用のプログラムの起動確認")        'ログ

                            If System.IO.File.Exists(klib.GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                                Call Shell("""" & klib.GetAppPath() & "\SYTAREXAnuKKros.exe""", AppWinStyle.MinimizedFocus)
                                fno = LogManagement.WriteLog(1, "終了プログラムを起動")        'ログ
                                ' A fixed five-second pause after launching, before the wait for
                                ' the termination program to end begins.
                                System.Threading.Thread.Sleep(5000)
                            Else
                                fno = LogManagement.WriteLog(1, "終了プログラムが見つかりません")        'ログ
                                Exit Sub
                            End If

                            If Setting.WaitWithTimeOut("ICCANuKKros", 120) = 1 Then
                                fno = LogManagement.WriteLog(1, "終了プログラムが終了しません")        'ログ
                                Exit Sub
                            End If
                            fno = LogManagement.WriteLog(1, "終了プログラムの停止を確認")        'ログ

                            rc = CleanReg(AgentVer)
                            WriteErrLogCR(rc)
                            ' Unlike the 200 and 204 branch, CleanReg code 9 is accepted here as
                            ' well as 0.
                            If rc = 0 Or rc = 9 Then
                                If System.IO.File.Exists(FName & "AgUd2.XML") Then
                                    UpDateMain(FName & "AgUd2.XML")
                                    rc = SetReg(AgentVer)
                                    WriteErrLogSR(rc)
                                Else
                                    fno = LogManagement.WriteLog(1, "設定ファイルがありません " & FName & "AgUd2.XML")        'ログ
                                End If
                            End If

                        ' Unknown versions are only logged; NowUD.flg, written above, is left in
                        ' place.
                        Case Else
                            fno = LogManagement.WriteLog(1, "設定変更処理 Win9x系 不明バージョン")        'ログ
                    End Select
                Else
                    Select Case AgentVer
                        ' Same sequence as the 9x 200 and 204 branch, except that no further
                        ' program is launched after SetReg.
                        Case 200, 204
                            fno = LogManagement.WriteLog(1, "設定変更処理 WinNT系 2.0.X")        'ログ
                            Call StopAgent()
                            rc = CleanReg(AgentVer)
                            WriteErrLogCR(rc)
                            If rc = 0 Then
                                If System.IO.File.Exists(FName & "AgUd2.XML") Then
                                    UpDateMain(FName & "AgUd2.XML")
                                    rc = SetReg(AgentVer)
                                    WriteErrLogSR(rc)
                                Else
                                    fno = LogManagement.WriteLog(1, "設定ファイルがありません " & FName & "AgUd2.XML")        'ログ
                                End If
                            End If

                        ' NT version 210 waits up to 300 seconds for the termination program to
                        ' end. After that it only copies files from AgUd2.XML, without CleanReg or
                        ' SetReg.
                        Case 210
                            fno = LogManagement.WriteLog(1, "設定変更処理 WinNT系 2.1.X ～ 4.X.")        'ログ
                            If Setting.WaitWithTimeOut("AlnoNo", 300) = 1 Then
                                fno = LogManagement.WriteLog(1, "ログ送信プログラムが終了していません")        'ログ
                            Else
                                fno = LogManagement.WriteLog(1, "ログ送信プログラム起動なし")
                            End If

                            If Setting.WaitWithStartUp("VeldeFen", 60) = 1 Then
                                fno = LogManagement.WriteLog(1, "再起動用のプログラムが起動していません")        'ログ
                                Exit Sub
                            End If
                            fno = LogManagement.WriteLog(1, "再起動用のプログラムの起動確認")        'ログ

                            If System.IO.File.Exists(klib.GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                                Call Shell("""" & klib.GetAppPath() & "\SYTAREXAnuKKros.exe""", AppWinStyle.MinimizedFocus)
                                fno = LogManagement.WriteLog(1, "終了プログラムを起動")        'ログ
                                System.Threading.Thread.Sleep(5000)
                            Else
                                fno = LogManagement.WriteLog(1, "終了プログラムが見つかりません")        'ログ
                                Exit Sub
                            End If

                            If Setting.WaitWithTimeOut("SYTAREXAnuKKros", 300) = 1 Then
                                fno = LogManagement.WriteLog(1, "終了プログラムが終了しません")        'ログ
                                Exit Sub
                            End If
                            fno = LogManagement.WriteLog(1, "終了プログラムの停止を確認")        'ログ

                            If System.IO.File.Exists(FName & "AgUd2.XML") Then
                                UpDateMain(FName & "AgUd2.XML")
                            End If

                        Case Else
                            fno = LogManagement.WriteLog(1, "設定変更処理 WinNT系 不明バージョン")        'ログ
                    End Select
                End If
            End If

        End If

    End Sub

    '
    '  キーのMACアドレスだけを取り出す
    '
    Private Function GetKeyMacAddr() As String
        ' Builds the MAC text from the DigitalID registry value. Any read failure, a missing value
        ' or a value shorter than 50 bytes returns "".
        Dim KeyValue As Byte()

        Dim KeyLen As Integer
        Dim RestIdx, MacIdx, mode As Integer
        Dim MacBytes, RestBytes As Byte()
        Dim Ch, MacText, Address As String

        Try
            ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SYTAREX", "DigitalID", KeyValue)
        Catch
            Return ""
        End Try

        Try
            ' If ReadRegistry never filled KeyValue, it is still Nothing and GetLength throws; that
            ' case also returns an empty string.
            KeyLen = KeyValue.GetLength(0)
        Catch
            Return ""
        End Try

        MacIdx = 0
        RestIdx = 0
        mode = 0
        KeyLen = KeyValue.GetLength(0)
        If KeyLen >= 50 Then
            MacBytes = Array.CreateInstance(GetType(Byte), KeyLen)
            RestBytes = Array.CreateInstance(GetType(Byte), KeyLen)
            ' The byte layout is chosen from the content: mode 1 when bytes 2 and 5 hold the
            ' characters V and M, otherwise mode 0.
            If KeyValue.GetValue(2) = Asc("V") And KeyValue.GetValue(5) = Asc("M") Then
                mode = 1
            End If

            Select Case mode
                Case 0
                    For k As Integer = 0 To KeyLen - 1
                        ' Mode 0 moves every third byte into MacBytes (indices 2, 5, ..., 35,
                        ' 12 bytes) and all other bytes into RestBytes. MacBytes keeps the full
                        ' length of KeyValue, so its unused tail stays zero.
                        If (((k + 1) Mod 3) = 0) And (k < 38) Then
                            MacBytes.SetValue(KeyValue.GetValue(k), MacIdx)
                            MacIdx = MacIdx + 1

                        Else
                            RestBytes.SetValue(KeyValue.GetValue(k), RestIdx)
                            RestIdx = RestIdx + 1
                        End If
                    Next
                Case 1
                    For k As Integer = 0 To KeyLen - 1
                        ' Mode 1 takes indices 2, 5, ..., 50, which is 17 bytes, the same count
                        ' the text loop below copies.
                        If (((k + 1) Mod 3) = 0) And (k < 51) Then
                            MacBytes.SetValue(KeyValue.GetValue(k), MacIdx)
                            MacIdx = MacIdx + 1

                        Else
                            RestBytes.SetValue(KeyValue.GetValue(k), RestIdx)
                            RestIdx = RestIdx + 1
                        End If
                    Next
                Case Else

            End Select
        Else
            Return ""
        End If

        ' Decoded with code page 932 (Shift_JIS). The zero bytes left at the end of MacBytes
        ' become NUL characters in MacText.
        MacText = System.Text.Encoding.GetEncoding(932).GetString(MacBytes)

        Address = ""
        'MACアドレス作成
        If mode = 0 Then
            ' Mode 0 skips NUL characters and puts a dash before each kept character at an odd
            ' position from 3 on. For example, 12 characters "001122334455" at positions 1 to 12
            ' become "00-11-22-33-44-55". The last character of MacText is not visited.
            KeyLen = Len(MacText) - 1

            For k As Integer = 1 To KeyLen
                Ch = Mid(MacText, k, 1)
                If Asc(Ch) <> 0 Then
                    If k >= 3 And ((k + 1) Mod 2) = 0 Then
                        Address = Address & "-"
                    End If
                    Address = Address & Ch
                End If
            Next
        Else
            ' Mode 1 copies the first 17 characters as they are, with no dashes inserted.
            For k As Integer = 1 To 17
                Address = Address & Mid(MacText, k, 1)
            Next
        End If
        Return Address
    End Function

    'レジストリ関連のエラー出力
    Private Function WriteErrLogCR(ByVal MsgNo As Integer) As String
        ' Maps a CleanReg result code to a log message and also returns the text, which Main_Job
        ' shows in its uninstall failure message box.
        Dim ErrMSG As String

        Select Case MsgNo
            Case 0
                ErrMSG = "レジストリの消去、サービスの停止を終了しました"
            Case 1
                ErrMSG = "管理者権限で作業を行って下さい"
            Case 2
                ErrMSG = "サービス削除プログラムを開始出来ませんでした"
            Case 3
                ErrMSG = "サービス削除プログラムが終了しませんでした"
            Case 9
                ErrMSG = "サービスの削除に失敗しました"
            Case Else
                ErrMSG = "何らかのエラーにより停止しました"
        End Select
        Call LogManagement.WriteLog(1, ErrMSG)        'ログ

        Return ErrMSG

    End Function
    'レジストリ関連のエラー出力
    Private Sub WriteErrLogSR(ByVal MsgNo As Integer)
        ' Maps a SetReg result code (0 to 5) to a log message; anything else gets the generic
        ' error text.
        Dim ErrMSG As String

        Select Case MsgNo
            Case 0
                ErrMSG = "レジストリの登録、サービスの開始を行いました"
            Case 1
                ErrMSG = "管理者権限で作業を行って下さい"
            Case 2
                ErrMSG = "サービス登録プログラムを開始出来ませんでした"
            Case 3
                ErrMSG = "サービス登録プログラムが終了しませんでした"
            Case 4
                ErrMSG = "サービスの登録を確認出来ませんでした"
            Case 5
                ErrMSG = "サービスを開始出来ませんでした"
            Case Else
                ErrMSG = "何らかのエラーにより停止しました"
        End Select
        Call LogManagement.WriteLog(1, ErrMSG)        'ログ

    End Sub

    '   Watchdogのバージョンをチェックし、その値を返す関数
    '  200 . . . LogonOffMonitorあり
    '  204 . . .SYTAREXWatchDogあり、旧アップデータの流れに沿った動作を行う
    '  210 . . .SYTAREXWatchDogあり、専用の処理を行う
    '
    'アップデート対象がVer2.1.0以降の時のみ有効な関数です
    Private Function CheckWDVer(ByVal SPath As String) As Integer
        ' Starts at 200 when LogOnOffMonitor is running. An existing file at SPath overrides that
        ' with 204, or with 210 when its file version is 2.1. For example, 2.1.x gives 210, while
        ' 2.2.x or 3.0 gives 204, and no file with no process gives 0.
        Dim Ver As Integer

        Ver = 0
        If klib.IsRunning("LogOnOffMonitor") = True Then
            Ver = 200
        End If
        If System.IO.File.Exists(SPath) Then
            Dim a_info As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(SPath)
            Ver = 204
            If a_info.FileMajorPart = 2 Then
                If a_info.FileMinorPart = 1 Then
                    Ver = 210
                End If
            End If
        End If
        Return Ver
    End Function

    '
    '    UpDate
    '
    '  常駐プログラムのコピー!!
    '
    Private Function UpDateMain(ByVal UpdateXMLName As String) As Integer
        ' Runs ModuleUpDate.Execute_UpDate on the given XML and logs the result. While a copy is
        ' already running it returns 0 without doing anything, the same value as a success.
        Dim rc As Integer
        Dim MyUpDate As New ModuleUpDate

        If NowUpDateing <> 1 Then
            NowUpDateing = 1
            Call LogManagement.WriteLog(1, "ファイルコピーを開始します " & UpdateXMLName)        'ログ


            rc = MyUpDate.Execute_UpDate(UpdateXMLName, "")
            If rc = 0 Then
                Call LogManagement.WriteLog(1, "ファイルコピーを終了")        'ログ
            Else
                Call LogManagement.WriteLog(1, "ファイルコピーエラー:" & MyUpDate.Execute_Update_Log)        'ログ
            End If
            NowUpDateing = 0

            Return rc
        Else
            Return 0
        End If

    End Function
    ' --- ReadConfigFile(FileName) -------------------------------
    ' COMの設定ファイルを読み込みます。
    ' 【引数】
    ' FileName: 設定ファイルの場所
    ' 【戻り値】
    ' 正常に実行された時は0
    ' --- ReadConfigFile(FileName) -------------------------------
    Private Function ReadConfigFile(ByVal FileName As String) As Integer
        ' Reads the config file as key/value pairs with VB Input, one field per call, and matches
        ' keys case-insensitively. It returns -1 when the file is missing or cannot be opened and
        ' 0 otherwise. Conf must already exist.
        Dim wks_filenum As Integer
        Dim wks_cmd As String
        Dim wks_param As String

        ' ファイルが見つかりません
        If (System.IO.File.Exists(FileName) = False) Then
            Return -1
        End If
        wks_filenum = FreeFile()

        ' ファイル オープン
        Try
            FileOpen(wks_filenum, FileName, OpenMode.Input)
        Catch

            Return -1
        End Try
        While Not EOF(wks_filenum)
            wks_cmd = ""
            wks_param = ""
            ' Each pass reads a key and then its value, and the EOF checks allow the file to end
            ' after a key with no value.
            If Not EOF(wks_filenum) Then Input(wks_filenum, wks_cmd)
            If Not EOF(wks_filenum) Then Input(wks_filenum, wks_param)


            '設定ファイル処理
            Select Case StrConv(wks_cmd, VbStrConv.Uppercase)
                Case "SERVERIP"
                    Conf.ServerIPAddress = wks_param
                Case "SERVERPORT"
                    Conf.ServerPort = wks_param
                Case "LISTENERPORT"
                    Conf.ListenerPort = wks_param
                Case "WINDOWVISIBLE"
                    Conf.StatusWindowVisible = wks_param
                ' These keys are recognized but ignored, so they are not logged as unknown in the
                ' Case Else branch.
                Case "CONNECTIONTIMEOUT"
                Case "SENDINTERVAL"
                Case "SERVERALIVELOG"
                Case "SERVERALIVELOG_SIZE"
                Case Else
                    If wks_cmd <> "" Then
                        LogManagement.WriteLog(1, "SYTAREXWdset.cfg Error cmd=" & wks_cmd & " Param=" & wks_param)
                    End If
            End Select

        End While

        FileClose(wks_filenum)

        Return 0

    End Function

    'サーバへの通知
    Private Function ServerConnect()
        ' Opens a TCP exchange with the configured server and blocks until it ends. Meanwhile
        ' Receive events reach TcpIpEventHandler, which answers the server's commands.
        iTcpIp = New TCPIP()

        ' イベントハンドラーを組み込む (Call Backルーチン名への関連付け)
        AddHandler iTcpIp.Receive, AddressOf Me.TcpIpEventHandler

        iTcpIp.Params = 0
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 5000
        iTcpIp.TransMode = 0
        iTcpIp.StartReceive()

        ' 通信が終了するまでループで待機
        Do While iTcpIp.IsRevALive
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        Loop
    End Function

    'コマンドの送信
    Private Function SendCommand(ByVal Cmd As String, ByVal NetWrite As System.IO.StreamWriter)
        Dim fno As Integer

        ' Each command is sent as one line and flushed at once so the server gets the reply
        ' without waiting for buffering, then it is logged.
        NetWrite.WriteLine(Cmd)
        NetWrite.Flush()
        fno = LogManagement.WriteLog(1, "Send->" & Cmd)        'ログ

    End Function

    Private Sub TcpIpEventHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        ' 同時に複数のスレッドが１つのPlcIpオブジェクトにアクセスしないように排他制御している。
        SyncLock Me

            ' メッセージをログに書き込む
            If e.Msg = "ALive" Then
                ALCnt += 1
            Else
                LogManagement.WriteLog(1, e.Msg)
            End If

            'コマンドを解析して、実行する
            CmdDecode_n_Instruct(sender, e)

        End SyncLock
    End Sub

    ''' <summary>
    ''' Answers server commands case-insensitively. PING gets "ALive", HALLO gets "WDUpdateStatus "
    ''' followed by UpDateResult, and CONNECT and any other command get no reply.
    ''' </summary>
    Private Function CmdDecode_n_Instruct(ByVal sender As Object, ByVal Args As TCPIPEventParam)
        Dim Cmd As String
        Dim NetWrite As IO.StreamWriter
        Dim WCmd As String

        Cmd = Args.Command
        NetWrite = Args.WriteStreem
        WCmd = StrConv(Cmd, VbStrConv.Uppercase)

        Select Case WCmd
            Case "CONNECT"
            Case "PING"
                Call SendCommand("ALive", NetWrite)
            Case "HALLO"
                Call SendCommand("WDUpdateStatus " & UpDateResult, NetWrite)
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Same agent-path detection and config loading as Main_Job. It then waits for VeldeFen,
    ''' deletes startup shortcuts, reports to the server and finally deletes NowUD.flg.
    ''' </summary>
    Private Sub Main_Job_DelCrypt()
        Dim FPath As String
        Dim FName As String
        Dim FileName As String
        Dim WDPath As String
        Dim WaitMinutes As Integer
        Dim WinVer As Integer
        Dim UpdateStepNumber As Integer

        WDPath = GetAppPath_init() + "\SYTAREXWatchDog.exe"
        WinVer = CheckWDVer(WDPath)
        ' WDPath is overwritten here with the folder path, so the fallback check below applies
        ' only when the first CheckWDVer returned 0.
        WDPath = GetAppPath_init()

        MyAppPath = GetAppPath_init()

        If WinVer = 0 Then
            WDPath = "C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe"
            WinVer = CheckWDVer(WDPath)
            If WinVer <> 0 Then
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If

        LogManagement.InitLogManagement(1, "UpDate", 5000, 1)


        'ICCCOMの初期設定を読み込む
        Conf = New Config
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible
        If System.IO.File.Exists(klib.GetAppPath() & "\" & ConfFile) Then
            ReadConfigFile(klib.GetAppPath() & "\" & ConfFile)
        End If


        WaitMinutes = 60
        ' Waits up to about 60 seconds for VeldeFen, checking once a second. A timeout only
        ' ends the wait.
        Do While Not IsRunning("VeldeFen")
            WaitMinutes = WaitMinutes - 1
            If WaitMinutes <= 0 Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(1000)
        Loop


        ' WinVer is reused to hold the OS family value from getVersion instead of the agent
        ' version.
        WinVer = getVersion()
        LogManagement.WriteLog(1, "WinVer=" & WinVer.ToString)
        If WinVer = 1 Then
            ' On the family with value 1, the shortcut is deleted under two spellings of the Start
            ' Menu startup folder; missing files and errors are ignored.
            FPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu)

            Try
                Kill(FPath & "\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk")
            Catch e As Exception

            End Try
            Try
                Kill(FPath & "\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk")
            Catch e As Exception

            End Try

        Else
            FPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)

            Dim i, ii As Integer
            Dim APath As String
            Dim WStr As String

            ii = 0
            APath = ""
            If Len(FPath) <> 0 Then
                ' Walks the path one character at a time, and at each backslash checks whether the
                ' prefix plus "All Users" is a directory. For example, for C:\Documents and
                ' Settings\All Users\Application Data the walk stops with APath = "C:\Documents
                ' and Settings\".
                For i = 1 To Len(FPath)
                    WStr = Mid(FPath, i, 1)
                    If WStr = "\" Then
                        APath = APath & WStr
                        If Dir(APath & "All Users", vbDirectory) <> "" Then
                            ii = 1
                            Exit For
                        End If
                    Else
                        APath = APath & WStr
                    End If
                Next
            End If
            If ii = 1 Then
                ' Every entry Dir returns for that folder is treated as a profile folder, and the
                ' shortcut is tried under two spellings of the startup folder path. Kill does not
                ' call Dir, so the Dir() enumeration below continues from where it left off.
                FName = Dir(APath, vbDirectory)
                While FName <> ""

                    FPath = APath & FName

                    FileName = FPath & "\ｽﾀｰﾄ ﾒﾆｭｰ\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk"
                    Try
                        If System.IO.File.Exists(FileName) = True Then
                            LogManagement.WriteLog(1, "ファイルを削除します:" & FileName)
                            Kill(FileName)
                        End If
                    Catch e As Exception
                        LogManagement.WriteLog(1, "ファイルを消せません:" & FileName)
                    End Try

                    FileName = FPath & "\スタート メニュー\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk"
                    Try
                        If System.IO.File.Exists(FileName) = True Then
                            LogManagement.WriteLog(1, "ファイルを削除します:" & FileName)
                            Kill(FileName)
                        End If
                    Catch e As Exception
                        LogManagement.WriteLog(1, "ファイルを消せません:" & FileName)
                    End Try
                    FName = Dir()
                End While
            End If

        End If
        ' UpdateStepNumber is set to 1 just before the check below, so the report sent is SUCCESS.
        UpdateStepNumber = 1

        Call LogManagement.WriteLog(1, "サーバへの通知処理")        'ログ

        'サーバへの通知処理
        'すべてのプロセスを停止出来たら、SUCCESS それ以外はFAILEDを返す
        'つまり、セキュリティは解除できない
        If UpdateStepNumber = 1 Then
            UpDateResult = "SUCCESS"
            Call ServerConnect()

        Else
            UpDateResult = "FAILED"
            Call ServerConnect()

        End If

        ' Checks once a second, up to 60 times, for NowUD.flg. The first time it is found it is
        ' deleted and the loop ends after one more sleep.
        WaitMinutes = 60
        While WaitMinutes > 0
            If Dir(klib.GetAppPath() & "\" & "NowUD.flg", vbNormal) <> "" Then
                Kill(klib.GetAppPath() & "\" & "NowUD.flg")
                WaitMinutes = 0
            End If
            WaitMinutes = WaitMinutes - 1
            System.Threading.Thread.Sleep(1000)
        End While


    End Sub

End Class
