' Runs one of several agent maintenance jobs, chosen by the name of the running executable:
' uninstall, install, the ICCIPL module swap, or the default auto-update. Main resets the Setting
' mode flags and passes control to Main_Job. Main_Job locates the agent folder with CheckWDVer,
' opens log channel LogNum, and branches on the uppercased file name from the command line. The
' auto-update path clears registration with Setting.CleanReg, copies the modules listed in
' AgUd2.XML through UpDateMain, re-registers with Setting.SetReg, and records the outcome in
' UpdateSucceeded. It then reports SUCCESS or FAILED plus a MAC string through ServerConnect,
' whose TcpIpEventHandler answers the server's HALLO with UpDateResult, so UpDateResult must be
' set before ServerConnect is called.
Imports System.Threading
Imports Microsoft.Win32
Imports System.io
Imports System.Text

Module startup

    ''' <summary>
    ''' Name of the optional settings file in the application folder. When the file is absent, the
    ''' CF_ defaults below stay in Conf.
    ''' </summary>
    Private Const ConfFile As String = "ICCWDSet.cfg"
    ''' <summary>
    ''' Defaults copied into Conf before the settings file is read. SERVERIP, SERVERPORT,
    ''' LISTENERPORT and WINDOWVISIBLE entries in the file override them.
    ''' </summary>
    Private Const CF_ServerIP As String = "172.29.1.210"
    Private Const CF_ServerPort As Integer = 3031
    Private Const CF_ListenerPort As Integer = 3032
    Private Const CF_StatusWindowVisible As Boolean = False
    ''' <summary>
    ''' Connection created by ServerConnect for the status report. Its Receive event is wired to
    ''' TcpIpEventHandler.
    ''' </summary>
    Private iTcpIp As TCPIP
    Private iTcpIpListener As TCPIP
    ''' <summary>
    ''' Counts ALive messages seen by TcpIpEventHandler. These are counted instead of logged.
    ''' </summary>
    Private ALCnt As Integer
    ''' <summary>
    ''' Reply text sent after WDUpdateStatus when the server sends HALLO. The handler reads it
    ''' during ServerConnect, so callers assign it first.
    ''' </summary>
    Private UpDateResult As String
    ''' <summary>
    ''' Re-entry guard for UpDateMain. It is 1 while a module copy is running and is reset to 0 when
    ''' Execute_UpDate returns.
    ''' </summary>
    Private NowUpDateing As Integer
    Private ExecXMLName As String
    Private ExecXMLUpdate As Integer
    Private ListenerMode As Integer
    ''' <summary>
    ''' Settings used for the server report. It is rebuilt from the CF_ constants in each job and
    ''' then overlaid by ReadConfigFile.
    ''' </summary>
    Private Conf As Config
    ''' <summary>
    ''' Log channel used by every WriteLog call in this module. Main_Job and Main_Job_DelCrypt call
    ''' InitLogManagement with it before their first write.
    ''' </summary>
    Private Const LogNum As Integer = 1
    ''' <summary>
    ''' Holds PkAgent.Cfg attributes between get and set. The install path clears only ReadOnly, and
    ''' a successful update sets only ReadOnly, so all other bits are preserved.
    ''' </summary>
    Dim Attr As FileAttributes
    ''' <summary>
    ''' Lock taken by TcpIpEventHandler so that two receive events never update ALCnt or reply at
    ''' the same time.
    ''' </summary>
    Private Mlock As New Object

    ''' <summary>
    ''' Clears PgDousaMode and RebootIPL_UpdateMode before Main_Job reads them, then ends the
    ''' process with End whichever branch Main_Job took.
    ''' </summary>
    Public Sub Main()

        NowUpDateing = 0
        Windows.Forms.Application.DoEvents()
        Setting.PgDousaMode = 0
        Setting.RebootIPL_UpdateMode = 0
        Main_Job()
        End
    End Sub

    ''' <summary>
    ''' Runs after a successful update. For each of the two uninstall keys, DisplayName is replaced
    ''' with AgentName only when the current value can be read and is not empty. A read exception
    ''' sets err and skips that key, and a write exception is swallowed, so the key keeps its old
    ''' name.
    ''' </summary>
    Private Sub Rename_UninstallName()
        Dim err As Integer
        Dim UninstallKey As String
        Dim adname As String
        Dim AgentName As String

        AgentName = "パソコン警備隊 エージェント"

        ' アンインストール名の変更１
        err = 0
        UninstallKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊 -Ver2.1"
        Try
            RegistryWrap.ReadRegistry(Registry.LocalMachine, UninstallKey, "DisplayName", adname)
        Catch excpt As Exception
            err = 1
        End Try
        If err = 0 And adname <> "" Then
            Try
                RegistryWrap.WriteRegistry(Registry.LocalMachine, UninstallKey, "DisplayName", AgentName)
            Catch excpt As Exception
            End Try
        End If
        ' アンインストール名の変更２
        err = 0
        ' Second uninstall key, handled exactly like the first with err reset to 0.
        UninstallKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊 -Ver2.2"
        Try
            RegistryWrap.ReadRegistry(Registry.LocalMachine, UninstallKey, "DisplayName", adname)
        Catch excpt As Exception
            err = 1
        End Try
        If err = 0 And adname <> "" Then
            Try
                RegistryWrap.WriteRegistry(Registry.LocalMachine, UninstallKey, "DisplayName", AgentName)
            Catch excpt As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Version comes from CheckWDVer on the watchdog executable beside this program. If that
    ''' returns 0, the fixed folder under Program Files is tried, and when it answers it becomes
    ''' MyAppPath and klib.MyAppPath. Version later selects the update sequence: 200 and 204 stop
    ''' the agent directly, 210 goes through the external stop program, and any other value only
    ''' logs an unknown version.
    ''' </summary>
    Private Sub Main_Job()
        Dim Version As Integer
        Version = 0
        Version = CheckWDVer(GetAppPath_init() & "\SYTAREXWatchDog.exe")
        Dim MyAppPath As String
        MyAppPath = GetAppPath_init()
        klib.MyAppPath = GetAppPath_init()
        If Version = 0 Then
            Version = CheckWDVer("C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe")
            If Version <> 0 Then
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
                klib.MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If


        ' The log must be opened here, before any branch writes to LogNum.
        LogManagement.InitLogManagement(LogNum, "UpDate", 5000, 1)

        Dim AppName As String
        Dim Command() As String
        Dim sMac As String
        Command = System.Environment.GetCommandLineArgs
        ' AppName is the uppercased file name of argument 0, so ICCUninstall.exe and ICCUNINSTALL
        ' both match the lists below. Each list names every accepted spelling, with and without
        ' .EXE.
        AppName = StrConv(System.IO.Path.GetFileName(Command(0)), VbStrConv.Uppercase)

        Dim NowFile As String
        Dim MAX As Integer
        Dim K As Boolean
        Dim UpdateFolder As String
        Dim HiberBoot As String
        Dim HiberVal As Integer
        Dim FNo As Integer

        '-- 2010/03/31
        If AppName = "ICCUNINSTALL.EXE" Or AppName = "ICCUNINSTALL" Or AppName = "ICCUNINSTALLV.EXE" Or AppName = "ICCUNINSTALLV" Or AppName = "ICCUNINSTALL864.EXE" Or AppName = "ICCUNINSTALL864" Or AppName = "ICCUNINSTALL832.EXE" Or AppName = "ICCUNINSTALL832" Or AppName = "ICCUNINSTALL64.EXE" Or AppName = "ICCUNINSTALL64" Then
            Dim UNINT_OK As Integer
            UNINT_OK = 1
            If UBound(Command) >= 1 Then
                If Trim(Command(1)) = "/UnInstallOperation" Then
                    UNINT_OK = 0
                End If
                NowFile = Command(1)
            End If
            If UNINT_OK = 0 Then
                Setting.InitStatus()
                Setting.ReadConfFile(GetAppPath)
                If Setting.TMS_STOP_MODE <> 0 Then
                    klib.isWindows7()
                End If
                ' The NowUninstall.DAT marker is written before StopAgent and CleanReg. Its
                ' Boolean result is not checked, so a failed write does not stop the uninstall.
                Call WriteUnInstallDAT()
                LogManagement.WriteLog(LogNum, "アンインストールモジュール起動")
                LogManagement.WriteLog(LogNum, "アンインストール処理開始")
                Call Setting.StopAgent()
                ' PgDousaMode values set in this method are 1 for install, 2 for uninstall, 3 for
                ' auto-update and 4 for ICCIPL. Here mode 2 is in effect when CleanReg runs.
                Setting.PgDousaMode = 2
                Dim CrErr As Integer
                Dim CrMsg As String
                CrErr = Setting.CleanReg(Version)
                ' WriteErrLogCR logs the text for the code and returns it for the message box. Any
                ' nonzero code, 9 included, aborts the uninstall, whereas the 210 update sequences
                ' accept 9.
                CrMsg = WriteErrLogCR(CrErr)
                If CrErr <> 0 Then
                    MsgBox("アンインストールに失敗しました。" & vbCrLf & CrMsg)
                    Exit Sub
                End If
            End If
        Else
            ' Install: the ReadOnly bit on PkAgent.Cfg is cleared before SetReg. If cloududt.flg
            ' exists, OPCloudUpdate is set to 1 so SetReg runs with it. The branch exits right
            ' after logging SetReg's result.
            If AppName = "ICCINSTALL.EXE" Or AppName = "ICCINSTALL" Or AppName = "ICCINSTALL832.EXE" Or AppName = "ICCINSTALL832" Or AppName = "ICCINSTALL864.EXE" Or AppName = "ICCINSTALL864" Then
                LogManagement.WriteLog(LogNum, "インストールモジュール起動")

                Attr = System.IO.File.GetAttributes(GetAppPath() & "\PkAgent.Cfg")
                System.IO.File.SetAttributes(GetAppPath() & "\PkAgent.Cfg", Attr And Not FileAttributes.ReadOnly)
                Setting.PgDousaMode = 1
                If System.IO.File.Exists(GetAppPath() & "\cloududt.flg") Then
                    Setting.OPCloudUpdate = 1
                End If
                Call WriteErrLogSR(Setting.SetReg(Version))
                Exit Sub
            End If
            '------
            '   2010/03/31-----
            If AppName = "ICCIPL.EXE" Or AppName = "ICCIPL" Or AppName = "ICCIPL832.EXE" Or AppName = "ICCIPL832" Or AppName = "ICCIPL864.EXE" Or AppName = "ICCIPL864" Then
                Setting.PgDousaMode = 4
                LogManagement.WriteLog(LogNum, "ICCIPL起動")
                ' 二重起動チェック
                Dim mtx_name As String
                Dim duplicate_flg As Boolean
                Dim duprun_check As System.Threading.Mutex

                mtx_name = "ICCIPLMUTEX"
                ' Mutexオブジェクトを作成する
                duprun_check = New System.Threading.Mutex(False, mtx_name)

                duplicate_flg = False

                Try
                    '既に起動しているか調べる
                    duplicate_flg = duprun_check.WaitOne(0, False)
                Catch amEx As System.Threading.AbandonedMutexException
                    '別のアプリケーションがミューテックスを解放しないで終了した
                    duplicate_flg = True
                End Try


                ' False means another process holds ICCIPLMUTEX. This run only logs and stops.
                If duplicate_flg = False Then
                    '   多重起動を検出した場合

                    '既に起動していると判断する
                    LogManagement.WriteLog(LogNum, "二重起動防止 既に起動しています")
                    Exit Sub
                End If

                LogManagement.WriteLog(LogNum, "二重起動防止 有効")

                Dim RetCode As Integer
                ' Conf is filled from the CF_ defaults first, so keys missing from the settings
                ' file keep their defaults.
                Conf = New Config
                Conf.ServerIPAddress = CF_ServerIP
                Conf.ServerPort = CF_ServerPort
                Conf.ListenerPort = CF_ListenerPort
                Conf.StatusWindowVisible = CF_StatusWindowVisible
                '   ＣＦＧ読み込み

                If System.IO.File.Exists(GetAppPath() + "\" + ConfFile) Then
                    ReadConfigFile(GetAppPath() + "\" + ConfFile)
                End If

                LogManagement.WriteLog(LogNum, "エージェントバージョン:" & Version.ToString)
                LogManagement.WriteLog(LogNum, "エージェントパス:" & MyAppPath)

                LogManagement.WriteLog(LogNum, "通知用サーバ、ポート:" & Conf.ServerIPAddress.ToString & " " & Conf.ServerPort.ToString())

                UpdateFolder = AdjustPath(Path.GetTempPath())

                LogManagement.WriteLog(LogNum, "設定ファイルフォルダ:" & UpdateFolder)

                Windows.Forms.Application.DoEvents()


                RetCode = 0

                Dim ApplyMode As Integer
                ApplyMode = 1
                If ApplyMode = 1 Then
                    Dim SrcDir As String
                    Dim DstDir As String
                    ' The source folder follows the uppercased application path. A path containing
                    ' OPERATION832 uses UPDATE\Operation832, one containing OPERATION64 uses
                    ' UPDATE\Operation64 (tested second, so it wins if both appear), and anything
                    ' else uses UPDATE\OperationV. For example, C:\A\Operation64 takes files from
                    ' C:\A\Operation64\..\UPDATE\Operation64\.
                    SrcDir = GetAppPath() & "\..\UPDATE\OperationV\"
                    DstDir = StrConv(GetAppPath(), VbStrConv.Uppercase)
                    If InStr(DstDir, "OPERATION832") <> 0 Then
                        SrcDir = GetAppPath() & "\..\UPDATE\Operation832\"
                    End If
                    If InStr(DstDir, "OPERATION64") <> 0 Then
                        SrcDir = GetAppPath() & "\..\UPDATE\Operation64\"
                    End If
                    ' DstDir is reused. After the uppercase test, it becomes the real application
                    ' path with a trailing backslash, so file names can be appended directly.
                    DstDir = GetAppPath() & "\"

                    Dim SvcFile As String
                    Dim SvcReplace As Integer
                    SvcFile = SrcDir & "ICCPASERVICE.EXE"
                    SvcReplace = 0
                    LogManagement.WriteLog(LogNum, "サービス入替検索対象 " & SvcFile)

                    Dim IplRun As Integer
                    Dim IplDir As String
                    ' A staged ICCPASERVICE.EXE triggers the service swap. ICCPNukkros.exe is run
                    ' and waited on for up to 60000 ms. Then ICCPAService is stopped and given 5
                    ' s, so its file is no longer in use when MoveDirectory copies over it.
                    ' SvcReplace = -1 remembers that a restart is needed.
                    If System.IO.File.Exists(SvcFile) Then
                        SvcReplace = -1
                        LogManagement.WriteLog(LogNum, "ICCPAService入れ替えモード")
                        LogManagement.WriteLog(LogNum, "ICCPNukkros.exeを実行")
                        Shell("""" & GetAppPath() & "\ICCPNukkros.exe""", vbMinimizedNoFocus, True, 60000)
                        LogManagement.WriteLog(LogNum, "ICCPNukkros.exeの実行終了")
                        Dim SvcStop As New System.ServiceProcess.ServiceController("ICCPAService")
                        Try
                            ' A stop failure is only logged. The files are moved whether or not
                            ' the service actually stopped.
                            SvcStop.Stop()
                            LogManagement.WriteLog(LogNum, "ICCPAServiceを停止")
                        Catch ex As Exception
                            LogManagement.WriteLog(LogNum, "ICCPAService停止失敗")
                        End Try
                        SvcStop.Close()
                        Thread.Sleep(5000)
                    Else
                        LogManagement.WriteLog(LogNum, "サービス入替検索対象 存在せず " & SvcFile)
                    End If

                    LogManagement.WriteLog(LogNum, "モジュール適用を開始します。 " & SrcDir & " -> " & DstDir)
                    ' Overwrite mode copies every staged file over the destination and deletes the
                    ' staged copy after a successful copy. The UPDATE folders themselves remain.
                    MoveDirectory(SrcDir, DstDir, True)
                    LogManagement.WriteLog(LogNum, "モジュール適用を終了しました。")

                    ' Packet.dll and wpcap.dll are removed after the move. A missing file or a
                    ' failed delete is ignored.
                    Try
                        System.IO.File.Delete(DstDir & "Packet.dll")
                    Catch ex As Exception
                    End Try
                    Try
                        System.IO.File.Delete(DstDir & "wpcap.dll")
                    Catch ex As Exception
                    End Try
                    LogManagement.WriteLog(LogNum, "Packet.dll wpcap.dllの削除")

                    LogManagement.WriteLog(LogNum, "アップデートモード解除")
                    ' Removes the update-in-progress flag, retrying when deletion throws. MAX
                    ' starts at 5 and drops by one after each failure, and the loop stops once it
                    ' goes below 0. That allows at most 6 attempts with 500 ms pauses, and after
                    ' that the flag is left in place.
                    MAX = 5
                    K = False
                    If System.IO.File.Exists(GetAppPath() + "\NowUD.flg") Then
                        Do While K = False
                            Try
                                Kill(GetAppPath() + "\NowUD.flg")
                                K = True
                            Catch exp As Exception
                                LogManagement.WriteLog(LogNum, "アップデートモード解除に失敗しました" & MAX.ToString())
                                Threading.Thread.Sleep(500)
                                MAX = MAX - 1
                                If MAX < 0 Then
                                    K = True
                                End If
                            End Try
                        Loop
                    Else
                        LogManagement.WriteLog(LogNum, "アップデートモードは解除されています")
                    End If

                    ' The service is restarted only if it was stopped above. A further 5 s wait
                    ' follows before IPLEXEC programs run.
                    If SvcReplace = -1 Then
                        Dim SvcStart As New System.ServiceProcess.ServiceController("ICCPAService")
                        Try
                            SvcStart.Start()
                            LogManagement.WriteLog(LogNum, "ICCPAServiceを再起動")
                        Catch ex As Exception
                            LogManagement.WriteLog(LogNum, "ICCPAServiceの再起動失敗")
                        End Try
                        SvcStart.Close()
                        Thread.Sleep(5000)
                        LogManagement.WriteLog(LogNum, "ICCPAServiceの再起動ウェイト終了")
                    End If

                    IplRun = 0
                    ' Every .exe under IPLEXEC, subfolders included, is started in turn with a 10
                    ' s wait each. Launch errors are logged and skipped. The folder is then
                    ' deleted. IplRun = 1 records only that the folder existed, and that alone
                    ' triggers the status report below.
                    IplDir = GetAppPath() & "\..\IPLEXEC"
                    If System.IO.Directory.Exists(IplDir) Then
                        Dim IplInfo As New DirectoryInfo(IplDir)
                        Dim IplFiles() As FileInfo
                        IplFiles = IplInfo.GetFiles("*.exe", SearchOption.AllDirectories)
                        For Each IplFile As FileInfo In IplFiles
                            LogManagement.WriteLog(LogNum, "IPLファイル実行 " & IplFile.FullName)
                            Try
                                Process.Start(IplFile.FullName).WaitForExit(10000)
                            Catch ex As Exception
                                LogManagement.WriteLog(LogNum, "実行エラー " & ex.Message)
                            End Try
                        Next
                        Try
                            System.IO.Directory.Delete(IplDir, True)
                        Catch ex As Exception
                            LogManagement.WriteLog(LogNum, "フォルダ削除失敗 " & IplDir & " " & ex.Message)
                        End Try
                        IplRun = 1
                    End If

                    If IplRun <> 0 Then
                        Dim NgFlag As String
                        NgFlag = GetAppPath() & "\SYSInfoH_NG.flg"
                        ' The NG flag is deleted first. Its presence after AlnoNoH.exe
                        ' returns can then only come from this report attempt.
                        System.IO.File.Delete(NgFlag)
                        ' The update status is reported through AlnoNoH.exe with a 10 s wait.
                        Process.Start(GetAppPath() & "\AlnoNoH.exe", "-setAUDstat 700").WaitForExit(10000)
                        ' If the NG flag is present, an empty IPLEXEC folder is recreated. On the
                        ' next ICCIPL run that folder exists again, so IplRun becomes 1 and the
                        ' report is retried even though no programs are inside.
                        If System.IO.File.Exists(NgFlag) Then
                            LogManagement.WriteLog(LogNum, "アップデート成功の送信が失敗したので、リトライ動作に入ります")
                            Try
                                IplDir = GetAppPath() & "\..\IPLEXEC"
                                System.IO.Directory.CreateDirectory(IplDir)
                                LogManagement.WriteLog(LogNum, "アップデート成功送信のリトライ情報を書き込みました")
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    ' ReleaseMutex is called only when this process owns the mutex, since
                    ' releasing an unowned mutex throws.
                    If duplicate_flg Then
                        duprun_check.ReleaseMutex()
                    End If
                    duprun_check.Close()
                    Exit Sub
                End If

            Else
                Dim UpdateSucceeded As Integer

                ' 1 means the update succeeded and SUCCESS is reported. Every jump to End_Of_Control
                ' before success leaves it at 0, so FAILED is sent.
                UpdateSucceeded = 0
                LogManagement.WriteLog(LogNum, "AutoUpdateモジュール起動")

                ' Auto-update: mode 3 is set before Setting reads its configuration.
                Setting.PgDousaMode = 3

                Setting.InitStatus()
                Setting.ReadConfFile(GetAppPath)
                If Setting.TMS_STOP_MODE <> 0 Then
                End If

                'Windows 8環境下で、システム更新がOFFになるのを防ぐ
                HiberBoot = ""
                ' HiberbootEnabled is read as text and parsed. An empty result means the value is
                ' absent. Text that does not parse leaves HiberVal at 0 and is treated as
                ' disabled. Any other number, for example 1, is overwritten with a DWORD 0, and
                ' hsupOn is written to fstup_stat_restore.cfg in Shift-JIS.
                RegistryWrap.ReadRegistry(Registry.LocalMachine, "SYSTEM\ControlSet001\Control\Session Manager\Power", "HiberbootEnabled", HiberBoot)
                HiberVal = 0
                Integer.TryParse(HiberBoot, HiberVal)
                If HiberBoot = "" Then
                    LogManagement.WriteLog(LogNum, "高速スタートアップのレジストリキーがありません。処理を続行します。")
                ElseIf HiberVal = 0 Then
                    LogManagement.WriteLog(LogNum, "高速スタートアップの設定が無効です。処理を続行します。")
                Else
                    LogManagement.WriteLog(LogNum, "高速スタートアップの設定が有効です。一時的に高速スタートアップを無効に設定し、次回起動時に有効にします。")
                    Dim RegErr As Integer
                    Dim PowerKey As RegistryKey
                    RegErr = 0
                    Try
                        ' CreateSubKey opens the key for writing or creates it. If it throws,
                        ' RegErr stays 1, and SetValue and Close are skipped.
                        PowerKey = Registry.LocalMachine.CreateSubKey("SYSTEM\ControlSet001\Control\Session Manager\Power")
                    Catch ex As Exception
                        RegErr = 1
                        LogManagement.WriteLog(LogNum, "高速スタートアップのレジストリ書き込みが出来ません" & ex.Message)
                    End Try
                    If RegErr = 0 Then
                        Try
                            PowerKey.SetValue("HiberbootEnabled", 0, RegistryValueKind.DWord)
                        Catch ex As Exception
                            LogManagement.WriteLog(LogNum, "高速スタートアップのレジストリ書き込みが出来ません(2)" & ex.Message)
                        End Try
                        PowerKey.Close()
                    End If
                    Dim RestoreFile As String
                    Dim RestoreEnc As Encoding
                    RestoreFile = GetAppPath() & "\fstup_stat_restore.cfg"
                    RestoreEnc = Encoding.GetEncoding("Shift-JIS")
                    Try
                        Dim RestoreWriter As New StreamWriter(RestoreFile, False, RestoreEnc)
                        RestoreWriter.Write("hsupOn")
                        RestoreWriter.Close()
                    Catch ex As Exception
                        LogManagement.WriteLog(LogNum, "高速スタートアップの再設定ファイル書き込みが出来ません" & ex.Message)
                    End Try
                End If

                Dim RetCode As Integer
                Conf = New Config
                Conf.ServerIPAddress = CF_ServerIP
                Conf.ServerPort = CF_ServerPort
                Conf.ListenerPort = CF_ListenerPort
                Conf.StatusWindowVisible = CF_StatusWindowVisible

                'NorleTraの設定をAgUd2.XMLファイルで行う方式を廃止して、設定ファイル(SYTAREXWdset.cfg)に移管
                If System.IO.File.Exists(GetAppPath() + "\" + ConfFile) Then
                    ReadConfigFile(GetAppPath() + "\" + ConfFile)
                End If

                ' NowUD.flg holds the current time and marks an update in progress. It is written
                ' only when RebootIPL_UpdateMode is 0, and it is removed after End_Of_Control
                ' whatever the outcome.
                If Setting.RebootIPL_UpdateMode = 0 Then
                    FNo = FreeFile()
                    Try
                        FileOpen(FNo, GetAppPath() & "\NowUD.flg", OpenMode.Output)
                        Print(FNo, DateTime.Now.ToString())
                        FileClose(FNo)
                    Catch exp As Exception
                        LogManagement.WriteLog(LogNum, "アップデート指示フラグ書込みに失敗しました " & GetAppPath() & "\NowUD.flg")
                    End Try
                Else
                    LogManagement.WriteLog(LogNum, "[*]IPLUPDATEにより、下位モジュールに通知するアップデート指示フラグ「NowUD.flg」の書込みを行いません ")
                End If

                LogManagement.WriteLog(LogNum, "エージェントバージョン:" & Version.ToString)
                LogManagement.WriteLog(LogNum, "エージェントパス:" & MyAppPath)

                LogManagement.WriteLog(LogNum, "通知用サーバ、ポート:" & Conf.ServerIPAddress.ToString & " " & Conf.ServerPort.ToString())

                ' AgUd2.XML is looked for in the user temp folder. AdjustPath's result is used
                ' directly as a prefix for that file name.
                UpdateFolder = AdjustPath(Path.GetTempPath())

                LogManagement.WriteLog(LogNum, "設定ファイルフォルダ:" & UpdateFolder)

                Windows.Forms.Application.DoEvents()

                Dim actualVersion As Integer
                ' プロダクトバージョン取得
                actualVersion = getVersion()

                ' An actualVersion of 1 selects the sequences whose log messages call them Win9x.
                ' Any other value takes the second Select.
                If actualVersion = 1 Then

                    Select Case Version
                        ' For 200 and 204, every failed step jumps to End_Of_Control with
                        ' UpdateSucceeded still 0. A missing AgUd2.XML is only logged and also
                        ' leaves it at 0.
                        Case 200, 204
                            LogManagement.WriteLog(LogNum, "設定変更処理 Win9x系 2.0.X")

                            Call Setting.StopAgent()
                            RetCode = Setting.CleanReg(Version)
                            Call WriteErrLogCR(RetCode)
                            If RetCode <> 0 Then
                                GoTo End_Of_Control
                            End If

                            If System.IO.File.Exists(UpdateFolder & "AgUd2.XML") Then
                                UpDateMain(UpdateFolder & "AgUd2.XML")
                                ' Success is judged from SetReg's code alone. UpDateMain's copy
                                ' result is only written to the log.
                                RetCode = Setting.SetReg(Version)
                                Call WriteErrLogSR(RetCode)
                                If RetCode <> 0 Then
                                    GoTo End_Of_Control
                                End If

                                LogManagement.WriteLog(LogNum, "SYTAREXPkUSA.exeを起動します")
                                ' Launched minimized without waiting, after registration succeeded
                                ' and before success is recorded.
                                Shell("""" & GetAppPath() & "\SYTAREXPkUSA.exe""", vbMinimizedFocus)
                                UpdateSucceeded = 1
                            Else
                                LogManagement.WriteLog(LogNum, "設定ファイルがありません " & UpdateFolder & "AgUd2.XML")
                            End If


                        Case 210

                            LogManagement.WriteLog(LogNum, "設定変更処理 Win9x系 2.1.X ～ 3.0.X")
                            ' The AlnoNo wait only decides which message is logged. Either way the
                            ' sequence continues.
                            If Setting.WaitWithTimeOut("AlnoNo", 300) = 1 Then
                                LogManagement.WriteLog(LogNum, "ログ送信プログラムが終了していません")
                            Else
                                LogManagement.WriteLog(LogNum, "ログ送信プログラム起動なし")
                            End If
                            ' The restart program VeldeFen must be running before the agent is
                            ' shut down. Otherwise the update is abandoned.
                            If Setting.WaitWithStartUp("VeldeFen", 60) = 1 Then
                                LogManagement.WriteLog(LogNum, "再起動用のプログラムが起動していません")
                                GoTo End_Of_Control
                            End If
                            LogManagement.WriteLog(LogNum, "再起動用のプログラムの起動確認")
                            ' The stop program is launched without waiting and given a fixed 5 s
                            ' before its exit is awaited. If the executable is missing, nothing is
                            ' stopped and the update is abandoned.
                            If System.IO.File.Exists(GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                                Shell("""" & GetAppPath() & "\SYTAREXAnuKKros.exe""", vbMinimizedFocus)
                                LogManagement.WriteLog(LogNum, "終了プログラムを起動")
                                Thread.Sleep(5000)
                            Else
                                LogManagement.WriteLog(LogNum, "終了プログラムが見つかりません")
                                GoTo End_Of_Control
                            End If
                            If Setting.WaitWithTimeOut("ICCANuKKros", 120) = 1 Then
                                LogManagement.WriteLog(LogNum, "終了プログラムが終了しません")
                                GoTo End_Of_Control
                            End If
                            LogManagement.WriteLog(LogNum, "終了プログラムの停止を確認")

                            RetCode = Setting.CleanReg(Version)
                            Call WriteErrLogCR(RetCode)
                            ' Code 9 is accepted here, so registration and copying proceed even
                            ' though CleanReg reported a service-removal failure.
                            If Not (RetCode = 0 Or RetCode = 9) Then
                                GoTo End_Of_Control
                            End If

                            If System.IO.File.Exists(UpdateFolder & "AgUd2.XML") Then
                                UpDateMain(UpdateFolder & "AgUd2.XML")
                                RetCode = Setting.SetReg(Version)
                                Call WriteErrLogSR(RetCode)
                                If RetCode = 0 Then
                                    UpdateSucceeded = 1
                                End If
                            Else
                                LogManagement.WriteLog(LogNum, "設定ファイルがありません " & UpdateFolder & "AgUd2.XML")
                                GoTo End_Of_Control
                            End If
                        Case Else
                            LogManagement.WriteLog(LogNum, "設定変更処理 Win9x系 不明バージョン")
                    End Select
                Else
                    Select Case Version
                        Case 200, 204

                            LogManagement.WriteLog(LogNum, "設定変更処理 WinNT系 2.0.X")
                            ' Unlike 210, StopAgent is called directly. CleanReg must return
                            ' exactly 0, or the copy and re-registration are skipped.
                            Call Setting.StopAgent()

                            RetCode = Setting.CleanReg(Version)
                            Call WriteErrLogCR(RetCode)
                            If RetCode = 0 Then
                                If System.IO.File.Exists(UpdateFolder & "AgUd2.XML") Then
                                    UpDateMain(UpdateFolder & "AgUd2.XML")
                                    RetCode = Setting.SetReg(Version)
                                    Call WriteErrLogSR(RetCode)
                                    If RetCode = 0 Then
                                        UpdateSucceeded = 1
                                    End If
                                Else
                                    LogManagement.WriteLog(LogNum, "設定ファイルがありません " & UpdateFolder & "AgUd2.XML")
                                End If
                            End If

                        Case 210
                            LogManagement.WriteLog(LogNum, "設定変更処理 WinNT系 2.1.X ～ 4.X.")


                            ' With RebootIPL_UpdateMode nonzero, the stop sequence is skipped and
                            ' CleanReg runs immediately. In the normal case, each failed step
                            ' leaves with Exit Select, which like the GoTo elsewhere reaches
                            ' End_Of_Control with UpdateSucceeded 0.
                            If Setting.RebootIPL_UpdateMode = 0 Then
                                If Setting.WaitWithTimeOut("AlnoNo", 300) = 1 Then
                                    LogManagement.WriteLog(LogNum, "ログ送信プログラムが終了していません")
                                Else
                                    LogManagement.WriteLog(LogNum, "ログ送信プログラム起動なし")
                                End If
                                If Setting.WaitWithStartUp("VeldeFen", 60) = 1 Then
                                    LogManagement.WriteLog(LogNum, "再起動用のプログラムが起動していません")
                                    Exit Select
                                End If
                                LogManagement.WriteLog(LogNum, "再起動用のプログラムの起動確認")
                                If System.IO.File.Exists(GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                                    Shell("""" & GetAppPath() & "\SYTAREXAnuKKros.exe""", vbMinimizedFocus)
                                    LogManagement.WriteLog(LogNum, "終了プログラムを起動")
                                    Thread.Sleep(5000)
                                Else
                                    LogManagement.WriteLog(LogNum, "終了プログラムが見つかりません")
                                    Exit Select
                                End If
                                If Setting.WaitWithTimeOut("SYTAREXAnuKKros", 120) = 1 Then
                                    LogManagement.WriteLog(LogNum, "終了プログラムが終了しません")
                                    Exit Select
                                End If
                                LogManagement.WriteLog(LogNum, "終了プログラムの停止を確認")
                            Else
                                LogManagement.WriteLog(LogNum, "[*]IPLUPDATEにより、主要プログラムの停止を行いません。")
                            End If

                            RetCode = Setting.CleanReg(Version)
                            Call WriteErrLogCR(RetCode)
                            ' As in the Win9x branch, 9 is tolerated here. Other nonzero codes
                            ' skip the update and leave UpdateSucceeded at 0.
                            If RetCode = 0 Or RetCode = 9 Then
                                If System.IO.File.Exists(UpdateFolder & "AgUd2.XML") Then
                                    UpDateMain(UpdateFolder & "AgUd2.XML")
                                    RetCode = Setting.SetReg(Version)
                                    Call WriteErrLogSR(RetCode)
                                    If RetCode = 0 Then
                                        UpdateSucceeded = 1
                                    End If
                                Else
                                    LogManagement.WriteLog(LogNum, "設定ファイルがありません " & UpdateFolder & "AgUd2.XML")
                                    ' Without AgUd2.XML the registry and services are still
                                    ' re-registered, but UpdateSucceeded stays 0, so FAILED is
                                    ' reported.
                                    RetCode = Setting.SetReg(Version)
                                    Call WriteErrLogSR(RetCode)
                                End If
                            End If
                        Case Else
                            LogManagement.WriteLog(LogNum, "設定変更処理 WinNT系 不明バージョン")
                    End Select

                End If
' Every auto-update path arrives here, success or not. The crypt option update, flag removal,
' runtime installers and server report all run regardless of UpdateSucceeded.
End_Of_Control:

                '   2011/06/21----
                UpdateCryptOption()

                LogManagement.WriteLog(LogNum, "アップデートモード解除")
                ' Same bounded retry as in the ICCIPL branch: at most 6 deletion attempts, 500 ms
                ' apart.
                MAX = 5
                K = False
                If System.IO.File.Exists(GetAppPath() + "\NowUD.flg") Then
                    Do While K = False
                        Try
                            Kill(GetAppPath() + "\NowUD.flg")
                            K = True
                        Catch exp As Exception
                            LogManagement.WriteLog(LogNum, "アップデートモード解除に失敗しました" & MAX.ToString())
                            Threading.Thread.Sleep(500)
                            MAX = MAX - 1
                            If MAX < 0 Then
                                K = True
                            End If
                        End Try
                    Loop
                Else
                    LogManagement.WriteLog(LogNum, "アップデートモードは解除されています")
                End If

                Dim Addon_DIR As String
                Dim Addon_FILE As String
                Dim UpperAppPath As String
                Dim INSTNOW As Integer

                ' Runtime installer selection mirrors the module source choice. Both path tests
                ' can fire if the path contains both strings, and INSTNOW = 1 stops the OperationV
                ' default from also running. The UPDATE copy is preferred over one in the
                ' application folder. Each installer starts via Shell without waiting and is
                ' followed by a fixed 5 s pause.
                INSTNOW = 0
                Addon_DIR = GetAppPath() & "\..\UPDATE\OperationV\"
                Addon_FILE = "VCR140x86.exe"
                UpperAppPath = StrConv(GetAppPath(), VbStrConv.Uppercase)
                LogManagement.WriteLog(LogNum, UpperAppPath & "カレントフォルダ")

                If InStr(UpperAppPath, "OPERATION832") <> 0 Then
                    Addon_DIR = GetAppPath() & "\..\UPDATE\Operation832\"
                    Addon_FILE = "VCR140x86.exe"
                    If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                        Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                        LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                        Thread.Sleep(5000)
                    Else
                        Addon_DIR = GetAppPath() & "\"
                        If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                            Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                            LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                            Thread.Sleep(5000)
                        End If

                    End If

                    INSTNOW = 1
                End If


                ' A 64 path runs two installers: VCR140x64.exe and then VCR140x86.exe, each with
                ' its own UPDATE-then-application-folder fallback.
                If InStr(UpperAppPath, "OPERATION64") <> 0 Then
                    Addon_DIR = GetAppPath() & "\..\UPDATE\Operation64\"
                    Addon_FILE = "VCR140x64.exe"

                    LogManagement.WriteLog(LogNum, Addon_DIR & "操作パス")
                    If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                        Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                        LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                        Thread.Sleep(5000)
                    Else
                        Addon_DIR = GetAppPath() & "\"
                        If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                            Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                            LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                            Thread.Sleep(5000)
                        End If
                    End If

                    Addon_DIR = GetAppPath() & "\..\UPDATE\Operation64\"
                    Addon_FILE = "VCR140x86.exe"
                    If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                        Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                        LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                        Thread.Sleep(5000)
                    Else
                        Addon_DIR = GetAppPath() & "\"
                        If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                            Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                            LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                            Thread.Sleep(5000)
                        End If

                    End If

                    INSTNOW = 1
                End If

                If INSTNOW = 0 Then
                    Addon_DIR = GetAppPath() & "\..\UPDATE\OperationV\"
                    Addon_FILE = "VCR140x86.exe"
                    If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                        Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                        LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                        Thread.Sleep(5000)
                    Else
                        Addon_DIR = GetAppPath() & "\"
                        If System.IO.File.Exists(Addon_DIR & Addon_FILE) Then
                            Shell("""" & Addon_DIR & Addon_FILE & """", vbMinimizedFocus)
                            LogManagement.WriteLog(LogNum, Addon_DIR & Addon_FILE & "実行")
                            Thread.Sleep(5000)
                        End If
                    End If
                End If

                LogManagement.WriteLog(LogNum, "サーバへの通知処理")
                ' An empty MAC string leaves the result as plain SUCCESS or FAILED. Otherwise it
                ' is wrapped as ":MAC=...;" after the result word.
                sMac = GetKeyMacAddr()

                If sMac <> "" Then
                    sMac = ":MAC=" & sMac & ";"
                End If
                ' On success, PkAgent.Cfg is set read-only again, undoing the install path's
                ' clearing, and the uninstall display names are updated only after the server
                ' session ends.
                If UpdateSucceeded = 1 Then
                    Attr = System.IO.File.GetAttributes(klib.GetAppPath() & "\PkAgent.Cfg")
                    System.IO.File.SetAttributes(klib.GetAppPath() & "\PkAgent.Cfg", Attr Or System.IO.FileAttributes.ReadOnly)
                    UpDateResult = "SUCCESS" & sMac
                    ServerConnect()

                    Rename_UninstallName()


                Else
                    UpDateResult = "FAILED" & sMac
                    ServerConnect()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a MAC string from the binary DigitalID registry value. It returns "" when the value
    ''' cannot be read, has no length, or is shorter than 50 bytes. Every third byte goes into bin2
    ''' and all other bytes into bin3. bin2 is then decoded with code page 932 and formatted
    ''' according to Sts.
    ''' </summary>
    Private Function GetKeyMacAddr() As String

        Dim inf() As Byte
        Dim bin2() As Byte
        Dim bin3() As Byte
        Dim k As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Sts As Integer
        Dim max As Integer
        Dim Adress As String
        Dim stmp1 As String
        Dim stmp2 As String

        Try
            RegistryWrap.ReadRegistry(Registry.LocalMachine, "SOFTWARE\SYTAREX", "DigitalID", inf)
        Catch excpt As Exception
            GetKeyMacAddr = ""
            Exit Function
        End Try

        Try
            max = inf.GetLength(0)
        Catch exp As Exception
            GetKeyMacAddr = ""
            Exit Function
        End Try

        i = 0
        j = 0
        Sts = 0

        max = inf.GetLength(0)
        If max >= 50 Then
            ReDim bin2(max - 1)
            ReDim bin3(max - 1)
            ' Byte 2 equal to &H56 and byte 5 equal to &H4D select layout 1. Any other content
            ' uses layout 0.
            If inf.GetValue(2) = &H56 And inf.GetValue(5) = &H4D Then
                Sts = 1
            End If
            Select Case Sts
                Case 0
                    ' Layout 0 takes indexes 2, 5, 8 … 35 (k < 38), which is 12 bytes. The rest of
                    ' bin2 stays zero because it was sized to the full input.
                    For k = 0 To max - 1
                        If (k + 1) Mod 3 = 0 And k < 38 Then
                            bin2.SetValue(inf.GetValue(k), i)
                            i = i + 1
                        Else
                            bin3.SetValue(inf.GetValue(k), j)
                            j = j + 1
                        End If
                    Next
                Case 1
                    For k = 0 To max - 1
                        ' Layout 1 takes indexes 2, 5 … 50 (k < 51), which is 17 bytes and matches
                        ' the 17 characters read back below.
                        If (k + 1) Mod 3 = 0 And k < 51 Then
                            bin2.SetValue(inf.GetValue(k), i)
                            i = i + 1
                        Else
                            bin3.SetValue(inf.GetValue(k), j)
                            j = j + 1
                        End If
                    Next
                Case Else

            End Select
        Else
            GetKeyMacAddr = ""
            Exit Function
        End If
        stmp1 = System.Text.Encoding.GetEncoding(932).GetString(bin2)

        Adress = ""
        If Sts = 0 Then
            ' Layout 0 drops NUL characters and puts "-" before each odd position from 3 on.
            ' Twelve characters "abcdefghijkl" become "ab-cd-ef-gh-ij-kl". The positions count the
            ' zero-filled tail too, which is why NULs are skipped rather than counted.
            max = Len(stmp1) - 1
            For k = 1 To max
                stmp2 = Mid(stmp1, k, 1)
                If Asc(stmp2) <> 0 Then
                    If k >= 3 And (k + 1) Mod 2 = 0 Then
                        Adress = Adress & "-"
                    End If
                    Adress = Adress & stmp2
                End If
            Next
        Else
            ' Layout 1 copies the first 17 decoded characters unchanged.
            For k = 1 To 17
                Adress = Adress & Mid(stmp1, k, 1)
            Next
        End If

        GetKeyMacAddr = Adress

    End Function

    ''' <summary>
    ''' Maps a CleanReg return code to log text, writes it, and returns it so the uninstall path can
    ''' show it. Codes 0, 1, 2, 3 and 9 have their own messages, and every other code shares one
    ''' generic message.
    ''' </summary>
    Private Function WriteErrLogCR(ByVal MsgNo As Integer) As String
        Dim stmp As String
        Select Case MsgNo
            Case 0
                stmp = "レジストリの消去、サービスの停止を終了しました"
            Case 1
                stmp = "管理者権限で作業を行って下さい"
            Case 2
                stmp = "サービス削除プログラムを開始出来ませんでした"
            Case 3
                stmp = "サービス削除プログラムが終了しませんでした"
            Case 9
                stmp = "サービスの削除に失敗しました"
            Case Else
                stmp = "何らかのエラーにより停止しました"
        End Select
        LogManagement.WriteLog(LogNum, stmp)
        Return stmp
    End Function

    ''' <summary>
    ''' Log-only counterpart for SetReg return codes 0 to 5. Any other value gets the generic
    ''' message.
    ''' </summary>
    Private Sub WriteErrLogSR(ByVal MsgNo As Integer)
        Dim stmp As String
        Select Case MsgNo
            Case 0
                stmp = "レジストリの登録、サービスの開始を行いました"
            Case 1
                stmp = "管理者権限で作業を行って下さい"
            Case 2
                stmp = "サービス登録プログラムを開始出来ませんでした"
            Case 3
                stmp = "サービス登録プログラムが終了しませんでした"
            Case 4
                stmp = "サービスの登録を確認出来ませんでした"
            Case 5
                stmp = "サービスを開始出来ませんでした"
            Case Else
                stmp = "何らかのエラーにより停止しました"
        End Select
        LogManagement.WriteLog(LogNum, stmp)
    End Sub


    ''' <summary>
    ''' Returns 0 when nothing is found, and 200 when IsRunning reports LogOnOffMonitor. If the file
    ''' exists it returns 204, overriding 200, unless its file version is exactly 2.1, which gives
    ''' 210. For example, 2.1.5 gives 210, while 2.2 or 3.0 gives 204.
    ''' </summary>
    Private Function CheckWDVer(ByVal SPath As String) As Integer
        Dim Ver As Integer
        Dim FileVer As System.Diagnostics.FileVersionInfo

        Ver = 0
        If IsRunning("LogOnOffMonitor") Then
            Ver = 200
        End If
        If System.IO.File.Exists(SPath) Then
            FileVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(SPath)
            Ver = 204
            If FileVer.FileMajorPart = 2 Then
                If FileVer.FileMinorPart = 1 Then
                    Ver = 210
                End If
            End If
        End If

        Return Ver
    End Function

    ''' <summary>
    ''' Runs ModuleUpDate.Execute_UpDate on the given XML with NowUpDateing held at 1, so only one
    ''' copy runs at a time. A nonzero result logs the Execute_Update_Log text.
    ''' </summary>
    Private Function UpDateMain(ByVal UpdateXMLName As String) As Integer

        Dim RetCode As Integer

        Dim ModuleUpDate As New ModuleUpDate


        If NowUpDateing <> 1 Then
            NowUpDateing = 1
            LogManagement.WriteLog(LogNum, "ファイルコピーを開始します " & UpdateXMLName)

            RetCode = ModuleUpDate.Execute_UpDate(UpdateXMLName, "")   '2003.6.5
            If RetCode = 0 Then
                LogManagement.WriteLog(LogNum, "ファイルコピーを終了")

            Else
                LogManagement.WriteLog(LogNum, "ファイルコピーエラー:" & ModuleUpDate.Execute_Update_Log)
            End If
            NowUpDateing = 0
            Return RetCode
        End If
    End Function

    ''' <summary>
    ''' Older parser that reads keys and values as alternating comma-separated fields. Each Input
    ''' call takes one field, so "SERVERPORT,3031" yields the key and then its value. Keys are
    ''' matched in upper case. Recognised keys without an action are accepted silently, and unknown
    ''' non-empty keys are logged.
    ''' </summary>
    Private Function ReadConfigFile_old(ByVal FileName As String) As Integer

        Dim SelectFreeFile As Integer
        Dim Param As String
        Dim Cmd As String

        '   2011/07/26 
        Dim Cmd_s As String
        '   -------------------

        If Not System.IO.File.Exists(FileName) Then
            Return -1
        End If

        SelectFreeFile = FreeFile()
        Try
            FileOpen(SelectFreeFile, FileName, OpenMode.Input)
        Catch exp As Exception
            ReadConfigFile_old = -1
            Exit Function
        End Try

        ' Each loop pass reads a key and a value. Each read checks EOF first, so a file ending
        ' after a key leaves the value empty.
        Do While Not EOF(SelectFreeFile)
            Cmd = ""
            Param = ""
            If Not EOF(SelectFreeFile) Then
                Input(SelectFreeFile, Cmd)
            End If
            If Not EOF(SelectFreeFile) Then
                Input(SelectFreeFile, Param)
            End If
            '-------------------
            '   2011/07/26 
            Cmd_s = StrConv(Cmd, VbStrConv.Uppercase)
            Select Case Cmd_s
                Case "SERVERIP"
                    Conf.ServerIPAddress = Param
                Case "SERVERPORT"
                    Conf.ServerPort = Param
                Case "LISTENERPORT"
                    Conf.ListenerPort = Param
                Case "WINDOWVISIBLE"
                    Conf.StatusWindowVisible = Param
                Case "CONNECTIONTIMEOUT"
                Case "SENDINTERVAL"
                Case "SERVERALIVELOG"
                Case "SERVERALIVELOG_SIZE"
                Case Else
                    If Cmd <> "" Then
                        LogManagement.WriteLog(LogNum, "SYTAREXWdset.cfg Error cmd=" & Cmd & " Param=" & Param)
                    End If
            End Select
        Loop

        FileClose(SelectFreeFile)

        Return 0
    End Function


    ''' <summary>
    ''' Reads key/value settings into Conf and returns -1 when the file is missing or cannot be
    ''' opened. Each record is split by SplitCmdParam, so both "SERVERIP=value" and "SERVERIP,value"
    ''' layouts work. Matching is case-insensitive. Returns 0 after the whole file has been read.
    ''' </summary>
    Public Function ReadConfigFile(ByVal FileName As String) As Integer

        Dim SelectFreeFile As Integer
        Dim Param As String
        Dim Cmd As String

        If Not System.IO.File.Exists(FileName) Then
            Return -1
        End If

        SelectFreeFile = FreeFile()
        Try
            FileOpen(SelectFreeFile, FileName, OpenMode.Input)
        Catch exp As Exception
            ReadConfigFile = -1
            Exit Function
        End Try

        Do While Not EOF(SelectFreeFile)
            Cmd = ""
            Param = ""
            If Not EOF(SelectFreeFile) Then
                Dim Line As String
                Input(SelectFreeFile, Line)
                SplitCmdParam(Line, Cmd, Param)
            End If
            ' With a comma layout, Input stops at the comma. The first field holds only the key,
            ' Param comes back empty, and the next field is read as the value. With "=", the whole
            ' record arrives at once and Param is already filled.
            If Param = "" Then
                If Not EOF(SelectFreeFile) Then
                    Input(SelectFreeFile, Param)
                End If
            End If

            ' Every pair is logged as read, before it is matched.
            LogManagement.WriteLog(LogNum, "SYTAREXWdset.cfg cmd=" & Cmd & " Param=" & Param)

            Select Case StrConv(Cmd, VbStrConv.Uppercase)
                Case "SERVERIP"
                    Conf.ServerIPAddress = Param
                Case "SERVERPORT"
                    ' Param is a string assigned to numeric and Boolean fields, relying on Visual
                    ' Basic's implicit conversion.
                    Conf.ServerPort = Param
                Case "LISTENERPORT"
                    Conf.ListenerPort = Param
                Case "WINDOWVISIBLE"
                    Conf.StatusWindowVisible = Param
                Case "CONNECTIONTIMEOUT"
                Case "SENDINTERVAL"
                Case "SERVERALIVELOG"
                Case "SERVERALIVELOG_SIZE"
                Case Else
                    If Cmd <> "" Then
                        LogManagement.WriteLog(LogNum, "SYTAREXWdset.cfg Error cmd=" & Cmd & " Param=" & Param)
                    End If
            End Select

        Loop

        FileClose(SelectFreeFile)

        Return 0
    End Function

    ' コマンドとパラメータを分ける
    Public Function SplitCmdParam(ByVal CmdLine As String, ByRef Cmd As String, ByRef Param As String)
        ' Splits at the first "=" or ",": characters before it form Cmd and those after form
        ' Param. Later separators are dropped rather than kept, so "A=b=c" gives Cmd "A" and Param
        ' "bc". Both parts are trimmed. A line without a separator gives Param "".
        Dim MAXCH As Integer
        Dim CntCH As Integer
        Dim iCh As String
        Dim Sts As Integer
        Cmd = ""
        Param = ""
        MAXCH = CmdLine.Length
        Sts = 0
        For CntCH = 1 To MAXCH
            iCh = Mid(CmdLine, CntCH, 1)
            If iCh = "=" Or iCh = "," Then
                Sts = 1
            Else
                If Sts = 0 Then
                    Cmd = Cmd + iCh
                Else
                    Param = Param + iCh
                End If
            End If
        Next CntCH
        Cmd = Trim(Cmd)
        Param = Trim(Param)
    End Function

    Private Function ServerConnect()

        ' Creates a new connection for each call and attaches TcpIpEventHandler before
        ' StartReceive, so no server message arrives without a handler.
        iTcpIp = New TCPIP
        AddHandler iTcpIp.Receive, AddressOf TcpIpEventHandler

        iTcpIp.Params = 0
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 5000
        iTcpIp.TransMode = 0 'OutBox
        iTcpIp.StartReceive()

        ' Blocks the caller until IsRevALive returns False, pumping window messages meanwhile.
        ' Main_Job does not continue past the report until the session has ended.
        Do While iTcpIp.IsRevALive() = True
            Windows.Forms.Application.DoEvents()
        Loop


    End Function

    Private Function SendCommand(ByVal Cmd As String, ByVal NetWrite As System.IO.StreamWriter)
        ' Flush sends the reply immediately instead of leaving it buffered. The sent text is
        ' logged afterwards.
        NetWrite.WriteLine(Cmd)
        NetWrite.Flush()
        LogManagement.WriteLog(LogNum, "Send->" & Cmd)
    End Function


    ' 	TcpIp 受信ハンドル
    Private Sub TcpIpEventHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        ' Counts ALive messages and logs every other message, then dispatches the command while
        ' still holding Mlock.
        SyncLock Mlock
            If e.msg = "ALive" Then
                ALCnt = ALCnt + 1
            Else
                LogManagement.WriteLog(LogNum, e.msg)
            End If
            CmdDecode_n_Instruct(sender, e)
        End SyncLock
    End Sub

    ' 　Server からのコマンドを実行する
    Private Function CmdDecode_n_Instruct(ByVal sender As Object, ByVal Args As TCPIPEventParam)
        ' Commands are matched in upper case. PING is answered with ALive, and HALLO is answered
        ' with "WDUpdateStatus " plus UpDateResult, for example "WDUpdateStatus FAILED". CONNECT
        ' and anything else get no reply.
        Dim Cmd As String
        Dim NetWrite As System.IO.StreamWriter

        Cmd = Args.Command

        NetWrite = Args.WriteStreem

        Select Case StrConv(Cmd, VbStrConv.Uppercase)
            Case "CONNECT" ' Telnet プロトコル処理 無視

            Case "PING"
                SendCommand("ALive", NetWrite)

            Case "HALLO"
                SendCommand("WDUpdateStatus " & UpDateResult, NetWrite)
            Case Else

        End Select
        Exit Function

    End Function

    ''' <summary>
    ''' Separate job that removes the startup shortcut of the automatic encryption service and
    ''' reports to the server. It locates the agent and reads settings exactly as Main_Job does.
    ''' </summary>
    Private Sub Main_Job_DelCrypt()

        ' SYTAREXDelCrypt.exeに統合
        Dim Version As Integer
        Dim LinkPath As String
        Dim Tm As Integer
        Dim StartMenu As String

        Version = CheckWDVer(GetAppPath_init() & "\SYTAREXWatchDog.exe")
        Dim MyAppPath As String
        MyAppPath = GetAppPath_init()
        klib.MyAppPath = GetAppPath_init()
        If Version = 0 Then
            Version = CheckWDVer("C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe")
            If Version <> 0 Then
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
                klib.MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If

        LogManagement.InitLogManagement(LogNum, "UpDate", 5000, 1)
        '   ＣＦＧ読み込み

        Conf = New Config
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible

        If System.IO.File.Exists(GetAppPath() + "\" + ConfFile) Then
            ReadConfigFile(GetAppPath() + "\" + ConfFile)
        End If

        ' This waits up to about 60 s for VeldeFen to start, then continues whether it did
        ' or not.
        Tm = 60

        Do While Not IsRunning("VeldeFen")
            Tm = Tm - 1
            If Tm <= 0 Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(1000)
        Loop

        Dim WinVer As Integer
        Dim SVC_Result As Integer
        '-----------------------
        '       Cの削除

        WinVer = getVersion()
        LogManagement.WriteLog(LogNum, "WinVer=" & WinVer.ToString)

        ' When getVersion returns 1, the shortcut is deleted from the user Start Menu under both
        ' the half-width and full-width folder spellings. Missing files are ignored.
        If WinVer = 1 Then
            StartMenu = System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu)
            Try
                Kill(StartMenu & "\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk")
            Catch exp As Exception
            End Try
            Try
                Kill(StartMenu & "\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk")
            Catch exp As Exception
            End Try
        Else
            ' Walks the CommonApplicationData path one character at a time. At each backslash it
            ' checks whether the prefix so far contains an All Users folder. For C:\Documents and
            ' Settings\All Users\Application Data, "C:\" fails and "C:\Documents and Settings\"
            ' matches, and that prefix becomes DirName.
            StartMenu = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            Dim JCnt As Integer
            Dim Cnt As Integer

            Dim iCh As String
            Dim DirName As String

            JCnt = 0
            DirName = ""
            If Len(StartMenu) <> 0 Then
                For Cnt = 1 To Len(StartMenu)
                    iCh = Mid(StartMenu, Cnt, 1)
                    If iCh = "\" Then
                        DirName = DirName & iCh
                        If Dir(DirName & "All Users", FileAttribute.Directory) <> "" Then
                            JCnt = 1
                            Exit For
                        End If
                    Else
                        DirName = DirName & iCh
                    End If
                Next
            End If
            If JCnt = 1 Then    ' All Users ディレクトリがあります
                Dim filename As String
                Dim NowPath As String
                ' Dir then enumerates every entry in that parent folder. For each one, the
                ' shortcut is deleted under both Start Menu spellings. Failures are logged per
                ' path and enumeration continues.
                filename = Dir(DirName, FileAttribute.Directory)
                Do While filename <> ""

                    NowPath = DirName & filename
                    Try
                        LinkPath = NowPath & "\ｽﾀｰﾄ ﾒﾆｭｰ\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk"
                        If System.IO.File.Exists(LinkPath) Then
                            LogManagement.WriteLog(LogNum, "ファイルを削除します:" & LinkPath)
                            Kill(LinkPath)
                        End If
                    Catch exp As Exception
                        LogManagement.WriteLog(LogNum, "ファイルを消せません:" & LinkPath)
                    End Try

                    Try
                        LinkPath = NowPath & "\スタート メニュー\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk"
                        If System.IO.File.Exists(LinkPath) Then
                            LogManagement.WriteLog(LogNum, "ファイルを削除します:" & LinkPath)
                            Kill(LinkPath)
                        End If
                    Catch exp As Exception
                        LogManagement.WriteLog(LogNum, "ファイルを消せません:" & LinkPath)
                    End Try
                    filename = Dir()
                Loop
            End If
        End If

        ' SVC_Result is fixed at 1, so this job always reports SUCCESS without a MAC suffix.
        SVC_Result = 1

        LogManagement.WriteLog(LogNum, "サーバへの通知処理")

        If SVC_Result = 1 Then
            UpDateResult = "SUCCESS"
            ServerConnect()
        Else
            UpDateResult = "FAILED"
            ServerConnect()
        End If

        ' Polls once a second for up to 60 s and deletes NowUD.flg as soon as it appears. Setting
        ' Tm to 0 and then decrementing it ends the loop.
        Tm = 60
        Do While Tm > 0
            If Dir(GetAppPath() + "\NowUD.flg") <> "" Then
                Kill(GetAppPath() + "\NowUD.flg")
                Tm = 0
            End If
            Tm = Tm - 1
            System.Threading.Thread.Sleep(1000)
        Loop

    End Sub
    '------------------------------
    '   2010/03/31
    Public Function WriteUnInstallDAT() As Boolean
        ' Writes "UnInstall " to Data\NowUninstall.DAT under the application folder. Any error
        ' jumps to Errline and returns False instead of throwing.
        On Error GoTo Errline
        Dim FNum As Integer
        Dim Msg As String

        FNum = FreeFile()
        FileOpen(FNum, GetAppPath & "\Data\NowUninstall.DAT", OpenMode.Output)
        Msg = "UnInstall "
        Print(FNum, Msg)
        FileClose(FNum)

        Return True

Errline:
        Return False
    End Function


    '   ２階層目のディレクトリの移動が出来ない!!
    '   MOVEDIRECT29をMOVEDIRECTORYに変更

    Public Sub CopyDirectory(ByVal stSourcePath As String, ByVal stDestPath As String, ByVal bOverwrite As Boolean)

        ' Recursive copy. If the destination folder is missing, it is created with the source
        ' folder's attributes, and overwrite is forced on for it and everything below. Otherwise,
        ' with bOverwrite False, only files absent at the destination are copied. Copy errors are
        ' logged in overwrite mode and ignored otherwise.
        If System.IO.Directory.Exists(stDestPath) = False Then
            'コピー先のディレクトリがないときは作る
            System.IO.Directory.CreateDirectory(stDestPath)
            'コピー先のディレクトリに、コピー元のディレクトリの属性をコピーする
            System.IO.File.SetAttributes(stDestPath, System.IO.File.GetAttributes(stSourcePath))
            bOverwrite = True
        End If
        If bOverwrite = True Then
            'すべてコピー
            'コピーするファイルをコピー
            For Each stOldPath As String In System.IO.Directory.GetFiles(stSourcePath)
                Dim stNewPath As String
                stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
                Try
                    System.IO.File.Copy(stOldPath, stNewPath, True)
                Catch exp As Exception
                    LogManagement.WriteLog(LogNum, "コピーエラー")
                End Try
                LogManagement.WriteLog(LogNum, "コピー" & stOldPath & "->" & stNewPath)
            Next
        Else
            '新しいファイルのみコピー
            For Each stOldPath As String In System.IO.Directory.GetFiles(stSourcePath)
                Dim stNewPath As String
                stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
                If System.IO.File.Exists(stNewPath) = False Then
                    Try
                        System.IO.File.Copy(stOldPath, stNewPath, False)
                    Catch exp As Exception
                    End Try
                End If
            Next
        End If
        '再帰的に、コピーする
        For Each stOldPath As String In System.IO.Directory.GetDirectories(stSourcePath)
            Dim stNewPath As String
            stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
            CopyDirectory(stOldPath, stNewPath, bOverwrite)
        Next

    End Sub
    ''' <summary>
    ''' Like CopyDirectory, but each file is copied and its source is then deleted. Only files move:
    ''' source folders are left behind, empty once every move succeeds. A missing destination folder
    ''' is created and forces overwrite for the whole subtree.
    ''' </summary>
    Public Sub MoveDirectory(ByVal stSourcePath As String, ByVal stDestPath As String, ByVal bOverwrite As Boolean)

        If System.IO.Directory.Exists(stDestPath) = False Then
            ' ファイル移動先のフォルダーがない時は作る
            System.IO.Directory.CreateDirectory(stDestPath)
            'コピー先のディレクトリに、コピー元のディレクトリの属性をコピーする
            System.IO.File.SetAttributes(stDestPath, System.IO.File.GetAttributes(stSourcePath))
            bOverwrite = True
        End If

        ' 移動元のディレクトリの全てのファイルを移動する
        If bOverwrite = True Then
            'すべてコピー
            '全ての移動元ファイルをコピーする
            For Each stOldPath As String In System.IO.Directory.GetFiles(stSourcePath)
                Dim stNewPath As String
                ' 移動群にサブフォルダーを含ませたまま
                stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
                Try
                    System.IO.File.Copy(stOldPath, stNewPath, True)
                Catch exp As Exception
                    LogManagement.WriteLog(LogNum, "コピーエラー")
                    ' A failed copy normally skips deleting the source and goes straight to the
                    ' log line. For a path containing ICCIPL.EXE, deletion of the source is still
                    ' attempted after the failed copy.
                    If InStr(UCase(stOldPath), "ICCIPL.EXE") = 0 Then
                        GoTo L20
                    End If
                End Try
                '移動元のファイルを削除する
                Try
                    System.IO.File.Delete(stOldPath)
                Catch exp As Exception
                    LogManagement.WriteLog(LogNum, "削除エラー")
                End Try
L20:
                LogManagement.WriteLog(LogNum, "ムーブ" & stOldPath & "->" & stNewPath)
            Next
        Else
            '新しいファイルのみ移動
            'stDestPath内のすべてを保持したまま移動
            For Each stOldPath As String In System.IO.Directory.GetFiles(stSourcePath)
                Dim stNewPath As String
                stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
                ' Without overwrite, files already at the destination are left untouched in both
                ' places. A failed copy continues with the next file and keeps the source.
                If System.IO.File.Exists(stNewPath) = False Then
                    '移動先にない場合、ファイルを移動()
                    ' 移動群にサブフォルダーを含ませたまま
                    Try
                        System.IO.File.Copy(stOldPath, stNewPath, False)
                    Catch exp As Exception
                        LogManagement.WriteLog(LogNum, "コピーエラー")
                        Continue For
                    End Try
                    '移動元のファイルを削除する
                    Try
                        System.IO.File.Delete(stOldPath)
                    Catch exp As Exception
                        LogManagement.WriteLog(LogNum, "削除エラー")
                    End Try
                End If
            Next
        End If

        ' 下位ディレクトリに対する再帰的に、移動を行う
        For Each stOldPath As String In System.IO.Directory.GetDirectories(stSourcePath)
            ' Each subfolder is handled recursively with the same bOverwrite, which may already
            ' have been forced to True above.
            Dim stNewPath As String
            stNewPath = System.IO.Path.Combine(stDestPath, System.IO.Path.GetFileName(stOldPath))
            MoveDirectory(stOldPath, stNewPath, bOverwrite)
        Next
    End Sub



End Module
