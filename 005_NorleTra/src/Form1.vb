' Runs once at start-up as a hidden form and acts as the agent's installer, uninstaller or
' updater, depending on the executable name it was launched under. Main_Job first locates the
' agent folder through CheckWDVer. It then takes one of three paths: delegate uninstallation to a
' helper and clean the registry, re-register services for an install, or run an XML-driven file
' update chosen by OS family and detected agent version. Update mode brackets its work with the
' NowUD.flg marker file and reports SUCCESS, WAIT_REBOOT or FAILED to the configured server
' through ServerConnect, whose receive handler answers the server's HALLO with the stored
' UpDateResult. Form1_Load ends the process as soon as Main_Job returns.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.ServiceProcess

Public Class Form1

    Public Sub New()
        MyBase.New()

        ' この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化処理を追加します。
    End Sub

    ''' <summary>
    ''' Created anew on each ServerConnect call; replies to the server go through the stream handed
    ''' to the receive handler, not through this field.
    ''' </summary>
    Private iTcpIp As TCPIP
    Private iTcpIpListener As TCPIP
    ''' <summary>
    ''' Counts received "ALive" messages; TcpIpEventHandler increments it under SyncLock Me instead
    ''' of logging them.
    ''' </summary>
    Private ALCnt As Integer
    Private ExecXMLName As String
    Private ExecXMLUpdate As Integer
    Private ListenerMode As Integer
    ''' <summary>
    ''' Conf holds the server address and ports used by ServerConnect. It gets the CF_ defaults
    ''' first and is then overwritten by whatever ReadConfigFile parses.
    ''' </summary>
    Private Conf As Config
    Private ExConf As Config

    ''' <summary>
    ''' Read from the folder returned by GetAppPath; a missing file leaves the defaults below in
    ''' force, and the port defaults also replace ports that a file sets to 0.
    ''' </summary>
    Private Const ConfFile = "ICCWDSet.cfg"
    Private Const CF_ServerIP = "172.29.1.210"
    Private Const CF_ServerPort = 3031
    Private Const CF_ListenerPort = 3032
    Private Const CF_StatusWindowVisible = False
    ''' <summary>
    ''' Status text sent to the server in reply to HALLO. Main_Job reaches it as Me.UpDateResult
    ''' because a local Integer of the same name shadows it there.
    ''' </summary>
    Private UpDateResult As String
    ''' <summary>
    ''' Re-entrancy guard for UpDateMain: 1 while an XML update is running, 0 otherwise.
    ''' </summary>
    Private NowUpDateing As Integer

    ''' <summary>
    ''' Log channel number passed to InitLogManagement and to every WriteLog call in this class.
    ''' </summary>
    Private Const LogNum = 1
    ''' <summary>
    ''' Display language: the value 1 keeps the Japanese captions, and any other value switches
    ''' Label1 and the window caption to English.
    ''' </summary>
    Private g_Disp_Lang As Integer

    ''' <summary>
    ''' All work happens inside the Load event. The window is minimised and hidden, Timer1 is
    ''' started to pump messages once a second, the mode flags are cleared, and Main_Job runs
    ''' synchronously. The End statement afterwards terminates the whole process, so the form is
    ''' only seen when DispForm shows it during install or uninstall.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Minimized
        NowUpDateing = 0

        Me.Visible = False
        Application.DoEvents()
        Timer1.Interval = 1000
        Timer1.Enabled = True
        PgDousaMode = 0
        TMS_STOP_MODE = 0

        Main_Job()

        End
    End Sub


    ''' <summary>
    ''' Sets the display name of two older uninstall entries under HKLM to the new agent name. A key
    ''' is updated only if its DisplayName can be read and is non-empty. Read and write errors are
    ''' swallowed, so a missing key just leaves nothing changed. Main_Job calls this only after a
    ''' successful update, once the SUCCESS report has been sent.
    ''' </summary>
    Private Sub Rename_UninstallName()
        Dim UpdVal As String
        Dim UpdKey As String
        Dim Err_Occurred As Integer

        UpdVal = "パソコン警備隊 エージェント"
        Err_Occurred = 0
        UpdKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & "パソコン警備隊 -Ver2.1"
        Dim DefVal1 As String
        Try
            ReadRegistry(Registry.LocalMachine, UpdKey, "DisplayName", DefVal1)
        Catch ex As Exception
            Err_Occurred = 1
        End Try
        If Err_Occurred = 0 And DefVal1 <> "" Then
            'レジストリの書き込み
            Try
                WriteRegistry(Registry.LocalMachine, UpdKey, "DisplayName", UpdVal)
            Catch ex As Exception

            End Try
        End If
        ' Err_Occurred must be cleared before the second key, or a failed first read would also
        ' skip the second. DefVal1 is reused and overwritten by the second read.
        Err_Occurred = 0
        UpdKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & "パソコン警備隊 -Ver2.2"
        Try
            ReadRegistry(Registry.LocalMachine, UpdKey, "DisplayName", DefVal1)
        Catch ex As Exception
            Err_Occurred = 1
        End Try
        If Err_Occurred = 0 And DefVal1 <> "" Then
            'レジストリの書き込み
            Try
                WriteRegistry(Registry.LocalMachine, UpdKey, "DisplayName", UpdVal)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Keeps the message loop moving while Main_Job blocks the UI thread in long waits and sleeps.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Form.ActiveForm can be Nothing when no form of the application is active. The resulting
    ''' exception is ignored, and setting Me.Visible still brings this form up.
    ''' </summary>
    Private Sub DispForm()
        Try
            Form.ActiveForm.Show()
        Catch ex As Exception

        End Try
        Me.Visible = True
    End Sub


    ''' <summary>
    ''' Dispatches on the executable's file name. ICCUNINSTALL runs the uninstall branch, ICCINSTALL
    ''' re-registers the agent, and any other name runs update mode. Ret carries the version code
    ''' from CheckWDVer (0, 200, 204 or 210) into CleanReg, SetReg and the update Select.
    ''' WinVer_init carries the outcome into the final report: 1 means SUCCESS, 16384 means
    ''' WAIT_REBOOT, and any other value means FAILED.
    ''' </summary>
    Private Sub Main_Job()
        Dim cmdArgs() As String
        Dim ModeStr As String
        Dim Ret As Integer
        Dim WinVer As Integer
        Dim NtRet As Integer
        Dim AppPath As String
        Dim ModuleXMLPath As String
        Dim UpDateResult As Integer
        Dim WinVer_init As Integer
        Dim result As Integer
        Dim Param As String
        Dim MsgRet As Integer
        Dim ret_flg As Boolean
        Dim ErrDetail As String
        Dim VerMajor As Integer, VerMinor As Integer, VerBuild As Integer
        Dim win64bit_flag As Integer
        Dim OSEnv64 As String
        Dim FlgFileNo As Integer


        ' A 32-bit process on 64-bit Windows sees PROCESSOR_ARCHITECTURE as x86 and finds the real
        ' architecture in PROCESSOR_ARCHITEW6432, so both are checked. The flag stays 0 only when
        ' both are missing or x86.
        win64bit_flag = 0
        OSEnv64 = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        If OSEnv64 Is Nothing OrElse OSEnv64 = "x86" Then
            OSEnv64 = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")
            If OSEnv64 Is Nothing OrElse OSEnv64 = "x86" Then
                win64bit_flag = 0
            Else
                win64bit_flag = 1
            End If
        Else
            win64bit_flag = 1
        End If

        Ret = 0

        ' The agent folder is this executable's folder if the watchdog executable there yields a
        ' non-zero code. Otherwise the fixed Program Files folder is tried and adopted only if its
        ' watchdog yields a non-zero code. MyAppPath is set together with AppPath, so the
        ' GetAppPath calls below see the chosen folder.
        ModuleXMLPath = GetAppPath_init() & "\SYTAREXWatchDog.exe"

        Ret = CheckWDVer(ModuleXMLPath)

        AppPath = GetAppPath_init()
        MyAppPath = GetAppPath_init()
        If Ret = 0 Then
            ModuleXMLPath = "C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe"
            Ret = CheckWDVer(ModuleXMLPath)
            If Ret <> 0 Then
                AppPath = "C:\Program Files\SYTAREXAgent2"
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If

        ' g_Disp_Lang is forced to 1 while InitStatus and ReadConfFile run, then replaced by the
        ' Disp_Lang value the configuration loaded.
        InitLogManagement(LogNum, "UpDate", 5000, 1)
        g_Disp_Lang = 1
        InitStatus()
        ReadConfFile(GetAppPath())
        g_Disp_Lang = Disp_Lang

        If g_Disp_Lang <> 1 Then
            Label1.Text = "Agent setting change"
            Me.Text = "Agent setting change "
        End If


        cmdArgs = Environment.GetCommandLineArgs()
        ' Only the file name of argument 0, upper-cased, is compared, so "iccuninstall.exe" and
        ' "IccUninstall" select the same branch.
        Param = StrConv(System.IO.Path.GetFileName(cmdArgs(0)), vbUpperCase)
        If Param = "ICCUNINSTALL.EXE" Or Param = "ICCUNINSTALL" Then
            Dim i As Integer
            MsgRet = 1
            ModeStr = "NULL"
            i = UBound(cmdArgs)
            ' The uninstall runs only when the first argument, trimmed, is exactly
            ' /UnInstallOperation. With no argument, or any other argument, MsgRet stays 1 and the
            ' method returns, after which Form1_Load ends the process.
            If i >= 1 Then
                If Trim(cmdArgs(1)) = "/UnInstallOperation" Then
                    MsgRet = 0
                End If
                ModeStr = cmdArgs(1)
            End If


            If MsgRet <> 0 Then
                Exit Sub
            End If


            ' The NowUninstall.DAT marker is written before anything is removed. Its Boolean
            ' result is not checked here, so a failed write does not stop the uninstall.
            WriteUnInstallDAT()


            DispForm()

            DeleteRegistrySubKey(Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\GblBrg")
            Dim NoRun As Integer
            Dim WinXP As Integer
            Dim ProcStr As String
            Dim WinVerMajor As Integer
            WinXP = 0
            NoRun = 0
            WinXP = isWinXPUpper()


            ' On 64-bit Windows XP or later, the 64-bit uninstaller does the work. It gets 60
            ' seconds to appear and, if it appeared, 300 seconds to exit. End then terminates this
            ' process whatever the outcome, so the code below runs only on 32-bit systems.
            If win64bit_flag <> 0 And WinXP <> 0 Then
                Me.Text = "Uninstall"
                ProcStr = """" & GetAppPath() & "\Operation64\SYTAREXUnInstall64.exe"" /UnInstallOperation"
                Call Shell(ProcStr, AppWinStyle.MinimizedFocus)

                result = WaitWithStartUp("SYTAREXUnInstall64", 60)
                If result = 1 Then
                    Call WriteLog(LogNum, "64bit Uninstaller Failed")
                    NoRun = 1
                End If
                If NoRun = 0 Then
                    result = WaitWithTimeOut("SYTAREXUnInstall64", 300)
                    If result = 1 Then
                        Call WriteLog(LogNum, "64bit Uninstaller Exit Failed")
                    End If
                End If
                End
            End If


            ' A major version of 6 or more hands the work to the uninstaller in OperationV. It
            ' uses the same 60/300-second waits and ends the process the same way.
            WinVer = getVersion_Ex(WinVerMajor)
            If WinVerMajor >= 6 Then
                Me.Text = "Uninstall"
                ProcStr = """" & GetAppPath() & "\OperationV\SYTAREXUnInstallV.exe"" /UnInstallOperation"
                Call Shell(ProcStr, AppWinStyle.MinimizedFocus)

                result = WaitWithStartUp("SYTAREXUnInstallV", 60)
                If result = 1 Then
                    Call WriteLog(LogNum, "Vista Uninstaller Failed")
                    NoRun = 1
                End If
                If NoRun = 0 Then
                    result = WaitWithTimeOut("SYTAREXUnInstallV", 300)
                    If result = 1 Then
                        Call WriteLog(LogNum, "Vista Uninstaller Exit Failed")
                    End If
                End If
                End
            End If

            NoRun = 0
            Dim CommandStr As String

            ' Older 32-bit systems first stop the agent's session with the end-session program,
            ' allowing 60 seconds to start and 120 to exit. A missing program or a failed wait is
            ' only logged through NoRun; the uninstall continues regardless.
            If File.Exists(GetAppPath() & "\SYTAREXAnuKKros.exe") Then

                CommandStr = """" & GetAppPath() & "\SYTAREXAnuKKros.exe" & """"
                Call Shell(CommandStr, AppWinStyle.MinimizedFocus)
                result = WaitWithStartUp("SYTAREXAnuKKros", 60)
                If result = 1 Then
                    Call WriteLog(LogNum, "End-session program not activated")
                    NoRun = 1
                End If
            Else
                Call WriteLog(LogNum, "End-session program not found")
                NoRun = 1
            End If
            If NoRun = 0 Then
                result = WaitWithTimeOut("SYTAREXAnuKKros", 120)
                If result = 1 Then
                    Call WriteLog(LogNum, "End-session program does not exit")
                    NoRun = 1
                Else
                    Call WriteLog(LogNum, "End-session program shutdown confirmed")
                End If
            End If

            Call WriteLog(LogNum, "Uninstall process started")

            ' PgDousaMode 2 is set before CleanReg. Its result code is turned into text by
            ' WriteErrLogCR, and only a non-zero code is shown to the user.
            StopAgent()
            PgDousaMode = 2
            NtRet = CleanReg(Ret)
            ErrDetail = WriteErrLogCR(NtRet)
            If NtRet <> 0 Then
                MsgBox("Uninstallation failed." & vbCrLf & ErrDetail)
            End If


            Exit Sub
        End If

        ' Install mode only re-registers: it sets PgDousaMode 1, calls SetReg with the detected
        ' version code and logs the result. No update files are copied.
        If Param = "ICCINSTALL.EXE" Or Param = "ICCINSTALL" Then
            DispForm()

            PgDousaMode = 1
            NtRet = SetReg(Ret)
            WriteErrLogSR(NtRet)
            Exit Sub
        End If

        PgDousaMode = 3
        WinVer_init = 0

        ' Conf and ExConf are reset and given built-in defaults, and each configuration file is
        ' read only if it exists. ReadConfigFile writes into Conf for both files, so keys in
        ' PkSetting.conf override those from ICCWDSet.cfg.
        Conf = Nothing
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible

        If File.Exists(GetAppPath() & "\" & ConfFile) Then
            ReadConfigFile(GetAppPath() & "\" & ConfFile)
        End If

        ExConf = Nothing
        ExConf.GUIViewMode = 1
        If File.Exists(GetAppPath() & "\" & "PkSetting.conf") Then
            ReadConfigFile(GetAppPath() & "\" & "PkSetting.conf")
        End If


        ' The devmon.dll check decides whether a DLL replacement is pending. A missing DLL or any
        ' unexpected result ends as FAILED, and major version 6 or more continues normally. For an
        ' older DLL with devmnew.dl_ present, AgudDMXP.xml from the temp folder is applied. On
        ' success devmnewXP.dl_ is copied over devmnew.dl_ and the outcome is 16384, reported as
        ' WAIT_REBOOT. Every exit from here jumps to UpDate_End2, skipping the crypt-option
        ' updates.
        If TMS_STOP_MODE = 0 Then
            result = GetFileVersion(GetAppPath() & "\devmon.dll", VerMajor, VerMinor, VerBuild)
            Select Case result
                Case -1
                    Call WriteLog(LogNum, "Devmon.dllが見つかりません。アップデートエラーです")
                    WinVer_init = 0
                    GoTo UpDate_End2
                Case 1
                    If VerMajor >= 6 Then
                        Call WriteLog(LogNum, "Devmon.dllのバージョンは新しい為、処理をそのまま続行します")
                    Else
                        ret_flg = File.Exists(GetAppPath() & "\devmnew.dl_")
                        If ret_flg = True Then
                            Call WriteLog(LogNum, "Devmon.dllのバージョンが古い為、置き換え処理を行います")

                            ModuleXMLPath = AdjustPath(System.IO.Path.GetTempPath())
                            UpDateResult = UpDateMain(ModuleXMLPath & "AgudDMXP.xml")
                            If UpDateResult <> 0 Then
                                WinVer_init = 0
                                GoTo UpDate_End2
                            Else
                                System.IO.File.Copy(GetAppPath() & "\devmnewXP.dl_", GetAppPath() & "\devmnew.dl_", True)
                                WinVer_init = 16384
                                GoTo UpDate_End2
                            End If
                        Else
                            Call WriteLog(LogNum, "devmnew.dl_によるDLL置き換えシステムがない為、処理をそのまま続行します")
                        End If
                    End If

                Case Else
                    Call WriteLog(LogNum, "Devmon.dll調査中にエラーが発生しました。アップデートエラーです")
                    WinVer_init = 0
                    GoTo UpDate_End2
            End Select

        End If


        Call WriteLog(LogNum, "アップデート作業を開始します")

        ' NowUD.flg marks an update in progress and holds the start time. It is removed at
        ' UpDate_End2, and a failure to create it is logged without stopping the update.
        FlgFileNo = FreeFile()
        Try
            FileOpen(FlgFileNo, GetAppPath() & "\NowUD.flg", OpenMode.Output)
            Print(FlgFileNo, DateTime.Now.ToString())
            FileClose(FlgFileNo)
        Catch ex As Exception
            Call WriteLog(LogNum, "Failed to write update indication flag" & GetAppPath() & "\NowUD.flg")
        End Try


        Call WriteLog(LogNum, "Agent version:" & Ret.ToString())
        Call WriteLog(LogNum, "Agent Path:" & AppPath)
        Call WriteLog(LogNum, "Notification server and port:" & Conf.ServerIPAddress.ToString() & " " & Conf.ServerPort.ToString())

        ' The update XML files are looked up in the user's temp folder; this string is
        ' concatenated directly with names such as AgUd2.XML below.
        ModuleXMLPath = AdjustPath(System.IO.Path.GetTempPath())

        Call WriteLog(LogNum, "Setup file folder:" & ModuleXMLPath)

        Application.DoEvents()

        ' getVersion returning 1 selects the branch the logs call Win9x, and every other value
        ' takes the NT branch. Within each branch, the version code from CheckWDVer picks the
        ' procedure.
        WinVer = getVersion()
        If WinVer = 1 Then
            ' Codes 200 and 204 mean the monitor process or the watchdog file was found without
            ' version 2.1. The agent is stopped, AgUd2.XML is applied, the helper is started, and
            ' the registry is cleaned and set again. An update error does not stop the sequence;
            ' only SetReg returning 0 counts as success.
            Select Case Ret
                Case 200, 204
                    'Win9x系 2.0.Xの場合"
                    Call WriteLog(LogNum, "Win9x series 2.0.X setup modification process")
                    StopAgent()
                    If File.Exists(ModuleXMLPath & "AgUd2.XML") = True Then

                        UpDateResult = UpDateMain(ModuleXMLPath & "AgUd2.XML")
                        If UpDateResult <> 0 Then
                            'アップデートエラー
                        End If
                        Call WriteLog(LogNum, "Activate SYTAREXPkUSA.exe")
                        ' SYTAREXPkUSA.exe is started without waiting for it.
                        Call Shell("""" & GetAppPath() & "\SYTAREXPkUSA.exe""", AppWinStyle.MinimizedFocus)
                        NtRet = CleanReg(Ret)
                        WriteErrLogCR(NtRet)
                        NtRet = SetReg(Ret)
                        WriteErrLogSR(NtRet)
                        If NtRet = 0 Then
                            WinVer_init = 1
                        End If
                    Else
                        Call WriteLog(LogNum, "Setup file not found" & ModuleXMLPath & "AgUd2.XML")
                    End If

                ' Code 210 means watchdog version 2.1. The log program is waited on for up to 300
                ' seconds, and VeldeFen must appear within 60. The end-session program is then
                ' started and given 5 seconds before its exit is awaited for up to 120. A failed
                ' step jumps to UpDate_End1, which still runs the crypt-option updates but leaves
                ' the outcome at FAILED.
                Case 210
                    Call WriteLog(LogNum, "設定変更処理 Win9x系 2.1.X ～ 3.0.X")

                    Dim result_wait As Integer

                    ' AlnoNoの終了を待つ
                    result_wait = WaitWithTimeOut("AlnoNo", 300)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "Log transmission program not ended")
                    Else
                        Call WriteLog(LogNum, "Log transmission program not activated")
                    End If

                    ' SYTAREXRebootstartの起動を待つ
                    result_wait = WaitWithStartUp("VeldeFen", 60)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "Reboot program not activated")
                        GoTo UpDate_End1
                    End If
                    Call WriteLog(LogNum, "Confirm reboot program activation")

                    'ENDセッションの起動
                    If File.Exists(GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                        Call Shell("""" & GetAppPath() & "\SYTAREXAnuKKros.exe""", AppWinStyle.MinimizedFocus)
                        Call WriteLog(LogNum, "Activate end session program")
                        System.Threading.Thread.Sleep(5000)
                    Else
                        Call WriteLog(LogNum, "End session program not found")
                        GoTo UpDate_End1
                    End If

                    'SYTAREXAnuKKros の終了を待つ
                    result_wait = WaitWithTimeOut("ICCANuKKros", 120)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "End session program does not exit")
                        GoTo UpDate_End1
                    Else
                        Call WriteLog(LogNum, "End session program shut down confirmed")
                    End If
                    'レジストリ、ファイルのクリーニング
                    NtRet = 0
                    If NtRet = 0 Or NtRet = 9 Then
                        If File.Exists(ModuleXMLPath & "AgUd2.XML") = True Then
                            UpDateResult = UpDateMain(ModuleXMLPath & "AgUd2.XML")
                            If UpDateResult <> 0 Then
                                'アップデートエラー
                            End If
                            NtRet = CleanReg(Ret)
                            WriteErrLogCR(NtRet)
                            System.Threading.Thread.Sleep(5000)
                            NtRet = SetReg(Ret)

                            ' The code from SetReg is replaced by the code from
                            ' Execute_ICCPAService, so both the logged message and the success
                            ' test reflect the service result.
                            NtRet = Execute_ICCPAService()
                            WriteErrLogSR(NtRet)

                            If NtRet = 0 Then
                                WinVer_init = 1
                            End If
                        Else
                            Call WriteLog(LogNum, "Configuration file not found" & ModuleXMLPath & "AgUd2.XML")
                        End If
                    End If

                ' Version code 0, meaning neither the monitor process nor a watchdog file was
                ' found, lands here and is reported as FAILED.
                Case Else
                    Call WriteLog(LogNum, "Unknown version of Win9x series setup modification process")
                    GoTo UpDate_End1


            End Select
        Else
            ' The NT versions of the 200/204 procedure do not start the extra helper program. They
            ' pause 5 seconds between CleanReg and SetReg to let the removal settle before
            ' re-registering.
            Select Case Ret
                Case 200, 204
                    'WinNTseries 2.0.Xの場合"
                    Call WriteLog(LogNum, "WinNTseries 2.0.x setup modification process")
                    StopAgent()
                    If File.Exists(ModuleXMLPath & "AgUd2.XML") = True Then
                        UpDateResult = UpDateMain(ModuleXMLPath & "AgUd2.XML")
                        If UpDateResult <> 0 Then
                            'アップデートエラー
                        End If
                        NtRet = CleanReg(Ret)
                        WriteErrLogCR(NtRet)
                        System.Threading.Thread.Sleep(5000)
                        NtRet = SetReg(Ret)
                        WriteErrLogSR(NtRet)
                        If NtRet = 0 Then
                            WinVer_init = 1
                        End If
                    Else
                        Call WriteLog(LogNum, "Configuration file not found" & ModuleXMLPath & "AgUd2.XML")
                    End If

                ' Same waits and end-session sequence as the Win9x 2.1 branch. The difference is
                ' that the update and registry work happens only after the end-session program's
                ' exit is confirmed.
                Case 210
                    Dim result_wait As Integer
                    'WinNTseries2.1.X～3.1.Xの場合
                    Call WriteLog(LogNum, "WinNTseries2.1.X - 3.1.X setup modification process")

                    ' AlnoNoの終了を待つ
                    result_wait = WaitWithTimeOut("AlnoNo", 300)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "Log transmission program not ended")
                    Else
                        Call WriteLog(LogNum, "Log transmission program not activated")
                    End If

                    ' SYTAREXRebootstartの起動を待つ
                    result_wait = WaitWithStartUp("VeldeFen", 60)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "Reboot program not activated")
                        GoTo UpDate_End1
                    End If
                    Call WriteLog(LogNum, "Confirm reboot program activation")

                    'ENDセッションの起動
                    If File.Exists(GetAppPath() & "\SYTAREXAnuKKros.exe") Then
                        Call Shell("""" & GetAppPath() & "\SYTAREXAnuKKros.exe""", AppWinStyle.MinimizedFocus)
                        Call WriteLog(LogNum, "Activate end session program.")
                        System.Threading.Thread.Sleep(5000)
                    Else
                        Call WriteLog(LogNum, "End session program not found")
                        GoTo UpDate_End1
                    End If

                    'SYTAREXAnuKKros の終了を待つ
                    result_wait = WaitWithTimeOut("SYTAREXAnuKKros", 120)
                    If result_wait = 1 Then
                        Call WriteLog(LogNum, "End session program does not exit")
                        GoTo UpDate_End1
                    Else
                        Call WriteLog(LogNum, "End session program shut down confirmed")

                        'レジストリ、ファイルのクリーニング
                        NtRet = 0
                        If NtRet = 0 Or NtRet = 9 Then
                            If File.Exists(ModuleXMLPath & "AgUd2.XML") = True Then
                                UpDateResult = UpDateMain(ModuleXMLPath & "AgUd2.XML")
                                If UpDateResult <> 0 Then
                                    'アップデートエラー
                                End If
                                NtRet = CleanReg(Ret)
                                WriteErrLogCR(NtRet)
                                System.Threading.Thread.Sleep(5000)
                                NtRet = SetReg(Ret)
                                WriteErrLogSR(NtRet)
                                If NtRet = 0 Then
                                    WinVer_init = 1
                                End If
                            Else
                                Call WriteLog(LogNum, "Configuration file not found" & ModuleXMLPath & "AgUd2.XML")

                                ' Without AgUd2.XML the registry and services are still set up
                                ' again, but WinVer_init stays 0, so the server receives FAILED.
                                NtRet = SetReg(Ret)
                                WriteErrLogSR(NtRet)

                            End If
                        End If
                    End If

                ' Version code 0 and unknown codes fall through to UpDate_End1 with WinVer_init
                ' still 0.
                Case Else
                    Call WriteLog(LogNum, "Unknown version of WinNT series setup modification process")
            End Select
        End If

' Reached by normal completion and by failed steps of the 210 procedures. Both crypt-option
' updates run whatever WinVer_init holds.
UpDate_End1:

        UpdateCryptOption()
        Update_MANCryptOption()

UpDate_End2:
        ' Deleting NowUD.flg is tried up to six times. The counter starts at 5, and each failure
        ' logs it, waits 500 ms and decrements. The loop gives up once it drops below 0, after
        ' counts 5, 4, 3, 2, 1 and 0 have been logged, about 3 seconds in total. If the file is
        ' already gone, only the unlocked message is logged.
        Call WriteLog(LogNum, "Unlock update mode")
        Dim UnLockRetryCount As Integer
        Dim EndFlag As Boolean
        UnLockRetryCount = 5
        EndFlag = False
        If File.Exists(GetAppPath() & "\NowUD.flg") Then
            While EndFlag = False

                Try
                    Kill(GetAppPath() & "\NowUD.flg")
                    EndFlag = True
                Catch ex As Exception
                    Call WriteLog(LogNum, "Failed to unlock update mode" & UnLockRetryCount.ToString())
                    System.Threading.Thread.Sleep(500)
                    UnLockRetryCount = UnLockRetryCount - 1
                    If UnLockRetryCount < 0 Then
                        EndFlag = True
                    End If
                End Try
            End While
        Else
            Call WriteLog(LogNum, "Update mode unlocked")
        End If


        ' After a successful update, the report waits 30 seconds.
        If WinVer_init = 1 Then
            System.Threading.Thread.Sleep(30000)
        End If

        Call WriteLog(LogNum, "Notification process sent to server")
        Dim MacAddr As String
        ' A non-empty MAC string is wrapped as ":MAC=<value>;" and appended to the status, e.g.
        ' "SUCCESS:MAC=<value>;". An empty one leaves the bare status word.
        MacAddr = GetKeyMacAddr()
        If MacAddr <> "" Then
            MacAddr = ":MAC=" & MacAddr & ";"
        End If

        ' Me. reaches the String field, because the local UpDateResult here is the Integer from
        ' UpDateMain. ServerConnect blocks until the server exchange ends, and only on SUCCESS are
        ' the old uninstall entries renamed afterwards.
        Select Case WinVer_init
            Case 1
                Me.UpDateResult = "SUCCESS" & MacAddr
                ServerConnect()
                Rename_UninstallName()
            Case 16384
                Me.UpDateResult = "WAIT_REBOOT" & MacAddr
                ServerConnect()
            Case Else
                Me.UpDateResult = "FAILED" & MacAddr
                ServerConnect()
        End Select
    End Sub

    ''' <summary>
    ''' Extracts a MAC-style string from the binary DigitalID registry value under HKLM. A read
    ''' failure, a missing value or a value shorter than 50 bytes gives an empty string.
    ''' </summary>
    Private Function GetKeyMacAddr() As String
        Dim KeyValue() As Byte
        Dim StrAsc As String
        Dim KeyLen As Integer
        Dim Ret As String
        Dim cnt As Integer
        Dim wKeyValue1() As Byte
        Dim ModeFlg As Integer
        Dim str1 As String
        Dim KeyValue2() As Byte

        Ret = ""
        Try
            ReadRegistry(Registry.LocalMachine, "SOFTWARE\SYTAREX", "DigitalID", KeyValue)
        Catch ex As Exception
            Ret = ""
            Return Ret
        End Try

        Try
            KeyLen = KeyValue.GetLength(0)
        Catch ex As Exception
            Ret = ""
            Return Ret
        End Try

        cnt = 0
        Dim cntA As Integer = 0
        Dim cntB As Integer = 0
        Dim cntC As Integer
        KeyLen = KeyValue.GetLength(0)
        If KeyLen < 50 Then
            Return ""
        End If
        ReDim KeyValue2(KeyLen - 1)
        ReDim wKeyValue1(KeyLen - 1)
        ' The layout is chosen by bytes 2 and 5: when they hold 86 and 77, ModeFlg is 1; otherwise
        ' it keeps its default of 0.
        If KeyValue(2) = 86 And KeyValue(5) = 77 Then
            ModeFlg = 1
        End If

        ' Every third byte (indices 2, 5, 8, …) is collected into KeyValue2 and the others into
        ' wKeyValue1. In mode 0 only indices below 38 qualify, giving 12 bytes (2 to 35). In mode
        ' 1 the limit is 51, giving 17 bytes (2 to 50). The rest of KeyValue2 stays zero.
        Select Case ModeFlg
            Case 0
                For cntC = 0 To KeyLen - 1
                    If ((cntC + 1) Mod 3 = 0) And (cntC < 38) Then
                        Call KeyValue2.SetValue(KeyValue.GetValue(cntC), cnt)
                        cnt += 1
                    Else
                        Call wKeyValue1.SetValue(KeyValue.GetValue(cntC), cntB)
                        cntB += 1
                    End If
                Next
            Case 1
                For cntC = 0 To KeyLen - 1
                    If ((cntC + 1) Mod 3 = 0) And (cntC < 51) Then
                        Call KeyValue2.SetValue(KeyValue.GetValue(cntC), cnt)
                        cnt += 1
                    Else
                        Call wKeyValue1.SetValue(KeyValue.GetValue(cntC), cntB)
                        cntB += 1
                    End If
                Next

            Case Else
        End Select

        ' Code page 932 turns the collected bytes into text, and the zero padding becomes NUL
        ' characters, which mode 0 skips.
        StrAsc = Encoding.GetEncoding(932).GetString(KeyValue2)
        str1 = ""
        ' Mode 0 walks characters 1 to Len-1 and drops NULs. Before each kept character at an odd
        ' position from 3 up it inserts a dash, so twelve characters c1…c12 become
        ' "c1c2-c3c4-c5c6-c7c8-c9c10-c11c12".
        If ModeFlg = 0 Then

            KeyLen = Len(StrAsc) - 1
            For cnt = 1 To KeyLen
                Ret = Mid(StrAsc, cnt, 1)
                If Asc(Ret) <> 0 Then
                    If (cnt >= 3) And ((cnt + 1) Mod 2 = 0) Then
                        str1 = str1 & "-"
                    End If
                    str1 = str1 & Ret
                End If
            Next
            Return str1
        End If

        ' Mode 1 returns the first 17 characters as they are, with no separators added.
        For cnt = 1 To 17

            str1 = str1 & Mid(StrAsc, cnt, 1)
        Next
        Return str1

    End Function


    ''' <summary>
    ''' Maps a CleanReg result code to a log line and returns the same text, so the uninstall branch
    ''' can show it in its failure message box. Unlisted codes, including negative ones, give the
    ''' generic shutdown text.
    ''' </summary>
    Private Function WriteErrLogCR(ByVal MsgNo As Integer) As String
        Dim MsgBuf As String

        Select Case MsgNo
            Case 0
                MsgBuf = "Registry deleted and service shutdown completed"
            Case 1
                MsgBuf = "Switch authority to admin to continue task."
            Case 2
                MsgBuf = "Failed to start Service deletion program."
            Case 3
                MsgBuf = "Failed to complete service deletion program"
            Case 9
                MsgBuf = "Failed to delete service"
            Case Else
                MsgBuf = "Shutdown due to error"
        End Select
        Call WriteLog(LogNum, MsgBuf)

        Return MsgBuf
    End Function


    ''' <summary>
    ''' Same mapping for the codes returned by SetReg and Execute_ICCPAService (0 to 5); the text is
    ''' only logged, not returned.
    ''' </summary>
    Private Sub WriteErrLogSR(ByVal MsgNo As Integer)
        Dim MsgBuf As String

        Select Case MsgNo
            Case 0
                MsgBuf = "Started registry entries and services."
            Case 1
                MsgBuf = "Switch authority to admin to continue task."
            Case 2
                MsgBuf = "Failed to start Service registration program"
            Case 3
                MsgBuf = "Service registration program not finished"
            Case 4
                MsgBuf = "Failed to confirm service registration"
            Case 5
                MsgBuf = "Failed to start service"

            Case Else
                MsgBuf = "Shutdown due to error"
        End Select
        Call WriteLog(LogNum, MsgBuf)
    End Sub


    ''' <summary>
    ''' Returns 1 when the file exists, with the major and minor parts of its version resource
    ''' filled in. Otherwise it returns -1 and leaves both at -1.
    ''' </summary>
    Private Function GetFileVersion(ByVal SPath As String, ByRef VerMajor As Integer, ByRef VerMinor As Integer, ByVal VerBuild As Integer) As Integer
        Dim Ret As Integer
        Dim result As Boolean
        Ret = 0

        VerMajor = -1
        VerMinor = -1
        VerBuild = -1

        result = File.Exists(SPath)
        If result = True Then
            Dim version As System.Diagnostics.FileVersionInfo = _
                System.Diagnostics.FileVersionInfo.GetVersionInfo(SPath)
            VerMajor = version.FileMajorPart
            VerMinor = version.FileMinorPart
            VerBuild = version.FileBuildPart
            Ret = 1
        Else
            Ret = -1
        End If
        Return Ret

    End Function

    ''' <summary>
    ''' Derives a version code for the installed agent. It is 200 if the LogOnOffMonitor process is
    ''' running, replaced by 204 when the watchdog file exists, and by 210 when that file's version
    ''' is 2.1. For example, a running monitor with a 2.1.5 watchdog gives 210, a 3.0 watchdog gives
    ''' 204, and neither gives 0, which Main_Job treats as not found.
    ''' </summary>
    Private Function CheckWDVer(ByVal SPath As String) As Integer
        Dim Ret As Integer
        Dim result As Boolean

        Ret = 0


        result = IsRunning("LogOnOffMonitor")
        If result = True Then
            Ret = 200
        End If


        result = File.Exists(SPath)
        If result = True Then
            Dim version As System.Diagnostics.FileVersionInfo = _
                System.Diagnostics.FileVersionInfo.GetVersionInfo(SPath)

            Ret = 204
            If version.FileMajorPart = 2 Then
                If version.FileMinorPart = 1 Then
                    Ret = 210
                End If
            End If
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Applies one update description through ModuleUpDate. A call made while NowUpDateing is 1
    ''' returns 0 without copying anything. Otherwise the flag is held for the duration, and the
    ''' code from Execute_UpDate is passed through, with 0 meaning success.
    ''' </summary>
    Private Function UpDateMain(ByVal UpdateXMLName As String) As Integer
        Dim UpdateModule As ModuleUpDate
        Dim Ret As Integer

        UpdateModule = New ModuleUpDate

        If NowUpDateing = 1 Then
            Exit Function
        End If
        NowUpDateing = 1

        Call WriteLog(LogNum, "File copying has started." & UpdateXMLName)

        Ret = UpdateModule.Execute_UpDate(UpdateXMLName, "")
        If Ret = 0 Then
            Call WriteLog(LogNum, "File copying is completed.")
        Else
            Call WriteLog(LogNum, "File copying error detected:" & UpdateModule.Execute_Update_Log)
        End If
        NowUpDateing = 0
        Return Ret
    End Function

    ''' <summary>
    ''' Parses a file as alternating key and value fields read with Input, so a line such as
    ''' SERVERPORT,3031 yields one key and one value; line breaks also separate fields. Keys are
    ''' compared upper-cased. Listed no-op keys and blank keys are ignored, and unknown keys are
    ''' logged. Returns -1 if the file is missing or cannot be opened, and 0 otherwise. Ports left
    ''' at 0 are reset to the CF_ defaults.
    ''' </summary>
    Private Function ReadConfigFile(ByVal FileName As String) As Integer
        Dim i As Integer
        Dim Param As String
        Dim Buf As String
        Dim Cmd As String


        If File.Exists(FileName) = False Then
            Return -1
        End If

        i = FreeFile()
        Try
            FileOpen(i, FileName, OpenMode.Input)
        Catch ex As Exception
            Return -1
        End Try
        While EOF(i) = False
            Cmd = ""
            '１行読込　改行があったら行が分割される
            Param = ""

            ' Each field is read only while data remains, so an odd number of fields leaves the
            ' last key with an empty value.
            If (EOF(i) = False) Then
                Input(i, Cmd)
            End If

            If (EOF(i) = False) Then
                Input(i, Param)
            End If


            Select Case StrConv(Cmd, vbUpperCase)
                Case "SERVERIP"
                    Conf.ServerIPAddress = Param
                Case "SERVERPORT"
                    Conf.ServerPort = CInt(Param)
                Case "LISTENERPORT"
                    Conf.ListenerPort = CInt(Param)
                Case "WINDOWVISIBLE"
                    Conf.StatusWindowVisible = CBool(Param)
                Case "CONNECTIONTIMEOUT"
                    'NOP
                Case "SENDINTERVAL"
                    'NOP
                Case "SERVERALIVELOG"
                    'NOP
                Case "SERVERALIVELOG_SIZE"
                    'NOP
                Case ""
                    'NOP
                Case Else
                    Buf = "SYTAREXWdset.cfg Error cmd=" & Cmd & " Param=" & Param
                    Call WriteLog(LogNum, Buf)

            End Select

        End While

        FileClose(i)
        If Conf.ListenerPort = 0 Then Conf.ListenerPort = CF_ListenerPort
        If Conf.ServerPort = 0 Then Conf.ServerPort = CF_ServerPort

        Exit Function
    End Function

    ''' <summary>
    ''' Connects to the configured server and blocks until the receiver stops. Meanwhile it checks
    ''' IsRevALive every 100 ms and pumps messages. Replies are sent from TcpIpEventHandler, so
    ''' UpDateResult must be set before this is called.
    ''' </summary>
    Private Function ServerConnect()
        iTcpIp = New TCPIP
        AddHandler iTcpIp.Receive, AddressOf TcpIpEventHandler
        iTcpIp.Params = 0
        iTcpIp.IPAddress = Conf.ServerIPAddress
        iTcpIp.Port = Conf.ServerPort
        iTcpIp.SendTImeOut = 5000
        iTcpIp.TransMode = 0

        iTcpIp.StartReceive()
        While iTcpIp.IsRevALive()
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While
    End Function

    ''' <summary>
    ''' Flush pushes the line out at once, so the server receives the reply without waiting for more
    ''' output.
    ''' </summary>
    Private Function SendCommand(ByVal Cmd As String, ByVal NetWrite As StreamWriter)
        NetWrite.WriteLine(Cmd)
        NetWrite.Flush()
        Call WriteLog(LogNum, "Send->" & Cmd)
    End Function

    ''' <summary>
    ''' SyncLock Me serialises receive events. ALive traffic is counted rather than logged, and
    ''' every message is then passed on for decoding.
    ''' </summary>
    Private Sub TcpIpEventHandler(ByVal sender As Object, ByVal e As TCPIPEventParam)
        SyncLock Me
            If e.msg <> "ALive" Then
                Call WriteLog(LogNum, e.msg)
            Else
                ALCnt += 1
            End If
            CmdDecode_n_Instruct(sender, e)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Commands are matched case-insensitively, and only PING and HALLO get replies. PING is
    ''' answered with ALive. HALLO is answered with "WDUpdateStatus " plus the current UpDateResult,
    ''' e.g. "WDUpdateStatus FAILED". CONNECT and unknown commands send nothing.
    ''' </summary>
    Private Function CmdDecode_n_Instruct(ByVal sender As Object, ByVal Args As TCPIPEventParam)
        Dim ComStr As String
        Dim NetWrite As StreamWriter

        ComStr = Args.Command
        NetWrite = Args.WriteStreem

        Select Case StrConv(ComStr, vbUpperCase)
            Case "CONNECT"

            Case "PING"
                SendCommand("ALive", NetWrite)
            Case "HALLO"
                SendCommand("WDUpdateStatus " & UpDateResult, NetWrite)
            Case Else

        End Select

    End Function

    ''' <summary>
    ''' Waits up to 60 seconds for VeldeFen, removes the startup shortcut, reports SUCCESS,
    ''' then removes NowUD.flg.
    ''' </summary>
    Private Sub Main_Job_DelCrypt()
        Dim result As Integer
        Dim AppPath As String
        Dim ModuleXMLPath As String
        Dim result_wait_cnt As Integer
        Dim WinVer As Integer
        Dim path As String
        Dim path1 As String
        Dim path2 As String
        Dim path3 As String
        Dim Ans As String
        Dim result_find As Integer
        Dim path_len As Integer
        Dim i As Integer
        Dim ModeStr As Integer
        Dim lnkfile As String

        result = 0

        ' Locates the agent folder the same way Main_Job does, but loads only ICCWDSet.cfg into
        ' Conf.
        ModuleXMLPath = GetAppPath_init() & "\SYTAREXWatchDog.exe"
        result = CheckWDVer(ModuleXMLPath)

        AppPath = GetAppPath_init()
        MyAppPath = GetAppPath_init()
        If result = 0 Then
            ModuleXMLPath = "C:\Program Files\SYTAREXAgent2\SYTAREXWatchDog.exe"
            result = CheckWDVer(ModuleXMLPath)
            If result <> 0 Then
                AppPath = "C:\Program Files\SYTAREXAgent2"
                MyAppPath = "C:\Program Files\SYTAREXAgent2"
            End If
        End If

        InitLogManagement(LogNum, "UpDate", 5000, 1)


        Conf = Nothing
        Conf.ServerIPAddress = CF_ServerIP
        Conf.ServerPort = CF_ServerPort
        Conf.ListenerPort = CF_ListenerPort
        Conf.StatusWindowVisible = CF_StatusWindowVisible
        If File.Exists(GetAppPath() & "\" & ConfFile) Then
            ReadConfigFile(GetAppPath() & "\" & ConfFile)
        End If

        'スタートアップの無効化を行う
        ModeStr = 0
        ' The counter is decremented before its check, so the loop stops after at most 60 passes
        ' and 59 one-second sleeps, or as soon as VeldeFen is running.
        result_wait_cnt = 60

        While IsRunning("VeldeFen") = False
            result_wait_cnt = result_wait_cnt - 1
            If result_wait_cnt <= 0 Then
                Exit While
            End If
            System.Threading.Thread.Sleep(1000)
        End While

        WinVer = getVersion()
        Call WriteLog(LogNum, "WinVer=" & WinVer.ToString())
        ' When getVersion returns 1, the startup shortcut is removed from the current user's Start
        ' Menu under two spellings of the Programs\Startup folders. A missing file only raises an
        ' ignored exception.
        Select Case WinVer
            Case 1

                path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu)
                Try
                    lnkfile = path & "\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk"
                    Kill(lnkfile)
                Catch ex As Exception
                End Try
                Try
                    lnkfile = path & "\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk"
                    Kill(lnkfile)
                Catch ex As Exception
                End Try

            Case Else
                ' Other systems walk the common application data path one character at a time,
                ' building a prefix, and at each backslash check whether the prefix contains an
                ' All Users folder. For C:\Documents and Settings\All Users\Application Data, the
                ' prefix C:\ fails and C:\Documents and Settings\ succeeds.
                path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
                result_find = 0
                Ans = ""
                path_len = Len(path)
                If path_len <> 0 Then
                    For i = 1 To Len(path)
                        path1 = Mid(path, i, 1)

                        If path1 = "\" Then
                            Ans = Ans & path1
                            path2 = Dir(Ans & "All Users", FileAttribute.Directory)
                            If path2 <> "" Then
                                result_find = 1
                                Exit For
                            End If
                        Else
                            Ans = Ans & path1
                        End If

                    Next i
                End If
                If result_find = 1 Then
                    ' フォルダ名を取得するループ
                    path3 = Dir(Ans, FileAttribute.Directory)
                    ' Each entry Dir returns from that folder is treated as a profile folder and
                    ' checked for the shortcut under both spellings of the Start Menu path. Dir()
                    ' without arguments continues the same listing.
                    Do While path3 <> ""
                        ' フォルダ名を変数 "path" に代入
                        path = Ans & path3

                        ' スタートメニューを削除
                        Try
                            lnkfile = path & "\ｽﾀｰﾄ ﾒﾆｭｰ\ﾌﾟﾛｸﾞﾗﾑ\ｽﾀｰﾄｱｯﾌﾟ\自動暗号ｻｰﾋﾞｽ.lnk"
                            If File.Exists(lnkfile) Then
                                Call WriteLog(LogNum, "Delete File:" & lnkfile)
                                Kill(lnkfile)
                                GoTo Kill_next1
                            End If

                        Catch ex As Exception
                            Call WriteLog(LogNum, "Don't Delete File:" & lnkfile)
                        End Try
Kill_next1:
                        ' スタートアップを削除
                        Try
                            lnkfile = path & "\スタート メニュー\プログラム\スタートアップ\自動暗号ｻｰﾋﾞｽ.lnk"
                            If File.Exists(lnkfile) Then
                                Call WriteLog(LogNum, "Delete File:" & lnkfile)
                                Kill(lnkfile)
                                GoTo Kill_next2
                            End If
                        Catch ex As Exception
                            Call WriteLog(LogNum, "Don't Delete File:" & lnkfile)
                        End Try
Kill_next2:

                        path3 = Dir()
                    Loop
                End If

        End Select

        ' result is set to 1 here, so this path always reports SUCCESS.
        result = 1
        Call WriteLog(LogNum, "Data is transmitted to the server")
        Select Case result
            Case 1
                UpDateResult = "SUCCESS"
                ServerConnect()
            Case Else
                UpDateResult = "FAILED"
                ServerConnect()
        End Select

        ' NowUD.flg is polled once a second for up to 60 seconds. When found, it is deleted and
        ' the counter set to 0; the decrement then takes it below the loop limit after one more
        ' sleep.
        result_wait_cnt = 60
        While result_wait_cnt > 0
            If Dir(GetAppPath() & "\NowUD.flg", 0) <> "" Then
                Kill(GetAppPath() & "\NowUD.flg")
                result_wait_cnt = 0

            End If
            result_wait_cnt = result_wait_cnt - 1
            System.Threading.Thread.Sleep(1000)
        End While

    End Sub

    ''' <summary>
    ''' Writes a one-line NowUninstall.DAT marker in the Data folder. On Error sends any failure,
    ''' such as a missing Data folder, to L0, so the function returns False instead of throwing.
    ''' </summary>
    Public Function WriteUnInstallDAT() As Boolean

        Dim NowUninstallFileNo As Integer

        On Error GoTo L0
        NowUninstallFileNo = FreeFile()
        FileOpen(NowUninstallFileNo, GetAppPath() & "\Data\NowUninstall.DAT", OpenMode.Output)
        PrintLine(NowUninstallFileNo, "UnInstall ")
        FileClose(NowUninstallFileNo)
        WriteUnInstallDAT = True
        Exit Function
L0:
        WriteUnInstallDAT = False
        Exit Function

    End Function

End Class
