''' <summary>
''' Entry module. Main sets up logging, hooks the session-ending event, starts three background
''' threads (a watchdog, LogOnOff and SIAM), and then runs a message loop with no form so the
''' process stays alive. When Windows logs off or shuts down, SystemEvents_SessionEnding runs
''' ProcessEndingJob. That job tells the DevCtl extension module to stop and polls the process list
''' for up to about 10 seconds until DevCtl is gone. IsRunning makes that check by scanning process
''' names, using Toolhelp or EnumProcesses depending on the OS version code.
''' </summary>
Module startup
    Dim WDMsg(10) As String
    Dim WDCounter(10) As Integer
    'ウォッチドッグスレッド
    Public Wd_thread As System.Threading.Thread

    Public Lg_thread As System.Threading.Thread
    Public Pm_thread As System.Threading.Thread
    'モジュールレベルの変数を宣言 トランザクション管理用
    Public smFileWrite As Integer
    Public smStartPM As Integer
    Public smStartLG As Integer


    Dim LogOnOffMode As LogOnOff

    'スレッド
    Public SIA_thread As System.Threading.Thread

    Dim SIAMMode As SIAM

    Public SIAM_thread As System.Threading.Thread

    Public smStartSIA As Integer
    Public smStartSIAM As Integer

    Public smTCPConnect As Integer

    ''' <summary>
    ''' Log channel passed to InitLogManagement and to every WriteLog call in this module.
    ''' </summary>
    Private Const LogNum As Integer = 5

    Public ExtModRevival As Integer

    Public Sub Main()
        LogManagement.InitLogManagement(LogNum, "AlnoNo", 10000, 1)
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SystemEvents_SessionEnding
        Wd_thread = New System.Threading.Thread(AddressOf New WatchDog().Form1_Load)
        LogOnOffMode = New LogOnOff
        Lg_thread = New System.Threading.Thread(AddressOf LogOnOffMode.LogOnOff_Load)
        SIAMMode = New SIAM
        SIAM_thread = New System.Threading.Thread(AddressOf SIAMMode.SIAM_Load)
        ' Background threads do not keep the process alive, so the Application.Run message loop is
        ' what holds it open.
        For Each Worker As System.Threading.Thread In {Wd_thread, Lg_thread, SIAM_thread}
            Worker.IsBackground = True
            Worker.Start()
        Next
        System.Windows.Forms.Application.Run()
    End Sub

    ''' <summary>
    ''' システムイベントでの終了処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SystemEvents_SessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        Dim msg As String


        ' Cancel is set and then cleared around the ending job, so the session end is allowed
        ' again once ProcessEndingJob returns. The reason is logged afterwards.
        e.Cancel = True 'ログオフ,ShutDown抑制
        'データを保存する処理など
        ProcessEndingJob()
        e.Cancel = False 'ログオフ,ShutDownを許可
        '本処理はWindows98/Meでは無効でした

        msg = "LogOff,ShutDownイベント:未定義です"
        If e.Reason = Microsoft.Win32.SessionEndReasons.Logoff Then
            msg = "ログオフしようとしています。"
        ElseIf e.Reason = Microsoft.Win32.SessionEndReasons.SystemShutdown Then
            msg = "シャットダウンしようとしています。"
        End If

        WriteLog(LogNum, msg)

    End Sub

    ''' <summary>
    ''' 終了処理をする場所
    ''' </summary>
    ''' <remarks>
    ''' ProcessEndingイベントと、OnSessionEndingイベントから呼び出されます</remarks>
    Public Sub ProcessEndingJob()
        Dim MsgBuffer As String
        Dim Result As Integer
        Dim LoopFlag As Boolean
        Dim EndTickCount As System.DateTime
        Dim ElapseSec As Integer

        ExtModRevival = 1
        'ログ書き出し
        MsgBuffer = "終了処理をおこなっています"
        Call WriteLog(LogNum, MsgBuffer)

        Call GetAllProcessStatus_ShutDown()

        '拡張モジュールの停止
        Call WriteLog(LogNum, "DevCtlの終了開始")
        ' Sends command code &H110 with argument 0 to the extension module. Its result is only
        ' logged and does not skip the wait below.
        Result = ExtModComm.SendCommandExtMod(&H110, 0)
        Call WriteLog(LogNum, "DevCtlの終了通知 Result=" & Result.ToString)

        '拡張モジュールの停止子スレッドが終了するまで待つ
        LoopFlag = False
        EndTickCount = Now

        Do
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(500)
            ' DateDiff from Now back to the earlier start time is negative, which is why Abs is
            ' applied. For example, 10.5 s after the start it gives -10, then 10, which ends the
            ' wait.
            ElapseSec = System.Math.Abs(DateDiff(DateInterval.Second, Now, EndTickCount))

            ' Polls every 500 ms, with DoEvents keeping messages flowing. The wait ends as soon as
            ' DevCtl is not found or 10 seconds have passed.
            If IsRunning("DevCtl") = False Then
                LoopFlag = True
                Call WriteLog(LogNum, "DevCtlの終了確認")
            End If
        Loop Until (LoopFlag = True) Or (ElapseSec >= 10) 'かOR10秒以上を超過した場合


        Call WriteLog(LogNum, "終了処理完了")

    End Sub


    Public Sub WatchDebug(ByVal CtlIdx As Integer, ByVal Msg As String)

    End Sub


    Private Function IsRunning(ByRef Process As String) As Boolean
        ' Matching is case-insensitive through UCase and works on substrings, so any process name
        ' containing the given text counts. With Resume Next, a failing call just moves on, and
        ' the result stays False unless a match was already seen.
        On Error Resume Next
        Dim Result As Integer
        Dim BufSize As Integer
        Dim BufRsvSize As Integer
        Dim ProcessCount As Integer
        Dim ProcIdx As Integer
        Dim hProcess As Integer
        Dim ModuleHandles(200) As Integer
        Dim ModName As String
        Dim BufLen As Integer
        Dim cbNeeded As Integer

        Dim SnapShot As Integer
        Dim PrStruct As ProcessDEF.PROCESSENTRY32
        Dim Result2 As Integer
        Dim ProcessName As String
        Dim ProcessList() As Integer


        IsRunning = False

        '======================== Win98 Get WindowsTaskProcessor ========================

        Select Case OSVersion.getVersion
            Case 1
                SnapShot = ProcessDEF.CreateToolhelp32Snapshot(ProcessDEF.TH32CS_SNAPPROCESS, 0)
                If SnapShot = 0 Then
                    Exit Function
                End If

                ' dwSize must hold the structure size before Process32First fills it.
                PrStruct.dwSize = Len(PrStruct)

                Result2 = ProcessDEF.Process32First(SnapShot, PrStruct)

                While Result2 <> 0
                    ProcessName = ProcessDEF.StrZToStr(PrStruct.szExeFile)
                    If InStr(1, UCase(ProcessName), UCase(Process), vbBinaryCompare) > 0 Then
                        IsRunning = True
                    End If
                    Result2 = ProcessDEF.Process32Next(SnapShot, PrStruct)
                End While

                ProcessDEF.CloseHandle(SnapShot)


                '======================== Win2000,XP Get WindowsTaskProcessor ========================
            Case 2
                'ブロックサイズの設定受信データ半分だから
                BufSize = 8
                BufRsvSize = 96

                ' The buffer doubles until it is larger than the byte count returned. For example,
                ' with 40 processes the sizes go 16, 32, 64, 128, then 256 returns 160, so 40 ids
                ' are read. The ids land from index 1, which is why the loop below starts at 1.
                Do While BufSize <= BufRsvSize
                    BufSize = BufSize * 2
                    ReDim ProcessList(CInt(BufSize / 4))
                    Result = ProcessDEF.EnumProcesses(ProcessList(1), BufSize, BufRsvSize)
                Loop
                ProcessCount = CInt(BufRsvSize / 4)

                For ProcIdx = 1 To ProcessCount
                    hProcess = ProcessDEF.OpenProcess(ProcessDEF.PROCESS_QUERY_INFORMATION Or ProcessDEF.PROCESS_VM_READ, 0, ProcessList(ProcIdx))
                    If hProcess <> 0 Then
                        ' Only the first module handle is used. It is the process's own
                        ' executable, and its full path is the text that gets matched.
                        Result = ProcessDEF.EnumProcessModules(hProcess, ModuleHandles(1), 200, cbNeeded)
                        If Result <> 0 Then
                            ModName = Space(ProcessDEF.MAX_PATH)
                            BufLen = ProcessDEF.MAX_PATH
                            Result = ProcessDEF.GetModuleFileNameExA(hProcess, ModuleHandles(1), ModName, BufLen)
                            If InStr(1, UCase(Left(ModName, Result)), UCase(Process), vbBinaryCompare) > 0 Then
                                IsRunning = True
                            End If
                        End If
                    End If
                    Result = ProcessDEF.CloseHandle(hProcess)
                Next
        End Select
    End Function


End Module
