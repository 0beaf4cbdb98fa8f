' Runs as a hidden, single-instance launcher that waits for an update to finish, then starts the
' main programs and, when configured, installs a capture driver. Load hides the form, quits if
' another copy is running, sets a 240-pass countdown and hands control to Main_Job. Main_Job polls
' once a second until the update flag file is gone or the countdown reaches zero, and no ICCIPL
' process remains. It then launches both executables, writes a marker file, checks the driver and
' the option file through ReadConfFile and GetOEM_Number, and ends the process. The TimeOut, OPF
' and OEM_MODE fields carry state between these methods.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub

	''' <summary>
	''' Pumps pending window messages on each tick; the launch and timeout paths disable the timer
	''' before exiting.
	''' </summary>
	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Call System.Windows.Forms.Application.DoEvents()

    End Sub

	''' <summary>
	''' Countdown shared by Main_Job and Main_Job_DelCrypt; each one-second pass subtracts one and
	''' the process ends once it drops below zero, so 240 allows 241 passes.
	''' </summary>
	Dim TimeOut As Integer
	''' <summary>
	''' OPFMail, OPFFTA and OPFFTAold hold 0 or 1 from characters one to three of the option text
	''' read by ReadConfFile; Main_Job resets them to 0 first.
	''' </summary>
	Dim OPFMail As Integer
	Dim OPFFTA As Integer
	Dim OPFFTAold As Integer
	''' <summary>
	''' Numeric mode kept as a string taken from character five of the option text and converted by
	''' GetOEM_Number; mode 1 enables the driver install and message steps.
	''' </summary>
	Dim OEM_MODE As String
	''' <summary>
	''' Log channel passed to every LogManagement call; InitLogManagement in Load runs before any
	''' WriteLog.
	''' </summary>
	Const LogNum = 1
	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'SYTAREXPkSYS.exeが起動しているかどうかは関係なくここにくればこのプロセスを終了します
		Call LogManagement.InitLogManagement(LogNum, "UpDate", 5000, 1)
		Me.WindowState = FormWindowState.Minimized
		Me.Visible = False
		' GetProcessesByName includes this process, so an upper bound above zero means a second
		' copy is already running and this one quits at once.
		If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
			Call LogManagement.WriteLog(LogNum, "SYTAREXWatchDog-Launch 二重起動防止処理")
			Application.Exit()
			End
		End If
		'タイマースタート
		Timer1.Enabled = True
		' With the one-second sleep in Main_Job this gives roughly a four-minute wait for the
		' update to finish.
		TimeOut = 240
		Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch 起動")
		Call Main_Job()
	End Sub

	''' <summary>
	''' Expects the decrypted option text to hold at least five characters; when ReadPkOptionCrp
	''' returns nonzero the fields keep their earlier values. Returns no value; callers read the
	''' fields.
	''' </summary>
	Function ReadConfFile(ByVal TPath As String)
		Dim tc As String
		Dim ch As String
		Dim chno As Integer
        ' Appends a backslash so the file name joins correctly, since GetAppPath never ends in
        ' one.
        If (Mid(TPath, TPath.Length, 1) <> "\") Then
            TPath = TPath & "\"
        End If
		If (CryJob.ReadPkOptionCrp(TPath & "PkOpt.Cfg", tc) = 0) Then
			ch = Mid(tc, 1, 1)
			If (ch = "X") Then
				chno = 0
			Else
				chno = 1
			End If
			OPFMail = chno
			ch = Mid(tc, 2, 1)
			If (ch = "n") Then
				chno = 0
			Else
				chno = 1
			End If
			OPFFTA = chno
			ch = Mid(tc, 3, 1)
			If (ch = "f") Then
				chno = 0
			Else
				chno = 1
			End If
			OPFFTAold = chno
			' Character four is not read. Subtracting &H30 turns an ASCII digit into its value,
			' e.g. "1" (&H31) gives 1, stored back as "1".
			ch = Mid(tc, 5, 1)
			chno = Asc(ch) - &H30
			OEM_MODE = Trim(chno)
		End If
	End Function
	''' <summary>
	''' A blank mode gives 0; a non-numeric mode makes the implicit conversion throw, which is
	''' caught and also gives 0. "1" returns 1.
	''' </summary>
	Public Function GetOEM_Number() As Integer
		Dim ReturnValue As Integer
		ReturnValue = 0
		Try
			If Trim(OEM_MODE) = "" Then
			Else
				ReturnValue = OEM_MODE
			End If
		Catch ex As Exception
			ReturnValue = 0
		End Try
		Return ReturnValue
	End Function

	''' <summary>
	''' Returns the private (fourth) part of the file version, or 0 when the file does not exist.
	''' </summary>
	Private Function CheckWDVer(ByVal SPath As String) As Integer
		Dim Ret As Integer
		Dim Fo As FileVersionInfo
		Ret = 0
		If System.IO.File.Exists(SPath) Then
			Fo = FileVersionInfo.GetVersionInfo(SPath)
			Ret = Fo.FilePrivatePart
		End If
		CheckWDVer = Ret
	End Function

	Private Sub Main_Job()
		Dim FilePath As String
		Dim FNum As Integer
		Dim Drv_Inst As Integer
        Dim RegValue As Object
        Dim NetpcR0_Pos As Integer

		Dim RetVal As Integer

        Dim FlgPath As String
        Dim EngPath As String
		' Defaults so a failed option read leaves mail off and mode "0", which skips the install
		' step.
		OPFMail = 0
		OPFFTA = 0
		OPFFTAold = 0
		OEM_MODE = "0"
		Do While 1
            FlgPath = klib.GetAppPath & "\NowUD.flg"

            ' And binds tighter than Or, so this reads (flag exists And TimeOut <> 0) Or ICCIPL
            ' running. When TimeOut reaches 0 with the flag still present and no ICCIPL process,
            ' the launch branch runs; the timeout branch below is reached only while ICCIPL keeps
            ' running.
            If Dir(FlgPath) <> "" And TimeOut <> 0 Or klib.IsRunning("ICCIPL") Then
                Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch アップデート終了確認中")
                Label1.Text = "システムをアップデート中です。お待ち下さい・・・"
            Else
                Try
                    ' Each program is started through NpLaunch.exe with the target path as a
                    ' quoted argument; a start failure is only logged and the sequence continues.
                    Shell("""" + klib.GetAppPath + "\NpLaunch.exe"" """ + klib.GetAppPath + "\SYTAREXPkSYS.exe""", AppWinStyle.NormalFocus)
                Catch ex As Exception
                    Call LogManagement.WriteLog(LogNum, "SYTAREXPkSYS-Launch SYTAREXPkSYS.exe起動失敗")
                End Try
                '問題があるとシステムが起動されないかの可能性がでてくるので３秒待つ
                System.Threading.Thread.Sleep(3000)
                Call LogManagement.WriteLog(LogNum, "SYTAREXPkSYS-Launch SYTAREXPkSYS起動")
                Try
                    Shell("""" + klib.GetAppPath + "\NpLaunch.exe"" """ + klib.GetAppPath + "\SYTAREXPkUSA.exe""", AppWinStyle.NormalFocus)
                Catch ex As Exception
                    Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch SYTAREXPkUSA.exe起動失敗")
                End Try
                Try
                    FNum = FreeFile()
                    ' Marker file written after launching; a write failure is only logged.
                    FileOpen(FNum, klib.GetAppPath & "\autoupdate_exec.flg", OpenMode.Output)
                    PrintLine(FNum, "アップデート直後に生成されます")
                    FileClose(FNum)
                Catch ex As Exception
                    Call LogManagement.WriteLog(LogNum, "autoupdate_exec.flg書込み失敗")
                End Try
                Timer1.Enabled = False
                System.Threading.Thread.Sleep(3000)
                Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch アップデート終了、SYTAREXPkUSA起動")

                Drv_Inst = 0
                EngPath = Environment.GetEnvironmentVariable("windir")
                ' Only Windows 6.0 checks the first driver file; every other version checks the
                ' second and also requires its version private part to be at least 5003, otherwise
                ' Drv_Inst drops to 0 so the installer runs again.
                If klib.isVista = True Then
                    EngPath = EngPath & "\System32\Drivers\NETPCR0.sys"
                Else
                    EngPath = EngPath & "\System32\Drivers\Win10Pcap.sys"
                End If
                If Dir(EngPath) <> "" Then
                    Drv_Inst = 1
                End If
                If Drv_Inst = 1 Then
                    Call LogManagement.WriteLog(LogNum, "メールドライバがインストールされていると判断 = " & EngPath)
                    If klib.isVista = False Then
                        If CheckWDVer(EngPath) < 5003 Then
                            Call LogManagement.WriteLog(LogNum, "メールドライバが古いと判断 = " & CheckWDVer(EngPath))
                            Drv_Inst = 0
                        End If
                    End If
                Else
                    Call LogManagement.WriteLog(LogNum, "メールドライバがインストールされていないと判断 = " & EngPath)
                End If

                NetpcR0_Pos = 0
                ' Starts empty so the service counts as absent unless ReadRegistry stores a
                ' display name; this result is only logged and does not affect the install
                ' decision.
                RegValue = ""
                FilePath = "SYSTEM\CurrentControlSet\services\NETPCR0"
                RegistryWrap.ReadRegistry(Registry.LocalMachine, FilePath, "DisplayName", RegValue)
                If RegValue <> "" Then
                    NetpcR0_Pos = 1
                End If
                If NetpcR0_Pos = 1 Then
                    Call LogManagement.WriteLog(LogNum, "メールドライバがインストールされていると判断 = " & FilePath & " DisplayName=" & RegValue)
                Else
                    Call LogManagement.WriteLog(LogNum, "メールドライバがインストールされていないと判断 = " & FilePath)
                End If
                Call ReadConfFile(klib.GetAppPath)
                If OPFMail = 0 Then
                    Call LogManagement.WriteLog(LogNum, "メールオプションが設定されていないと判断 = " & OPFMail)
                Else
                    Call LogManagement.WriteLog(LogNum, "メールオプションが設定されていると判断 = " & OPFMail)
                End If
                ' The install and message steps run only in mode 1; within it the installer starts
                ' only when the mail option is set and no acceptable driver was found.
                If GetOEM_Number() = 1 Then
                    If OPFMail <> 0 And (Drv_Inst = 0) Then
                        If klib.isVista = True Then
                            FilePath = klib.GetAppPath & "\NETPCR3.exe"
                        Else
                            FilePath = klib.GetAppPath & "\Win10PcapInstaller.exe"
                        End If
                        ' The runas verb asks Windows to start the installer elevated; the return
                        ' value is not checked, and the sleep gives the installer time before the
                        ' message program starts.
                        RetVal = ShellExecute(0, "runas", FilePath, "/Install", Nothing, 1)
                        Call LogManagement.WriteLog(LogNum, FilePath & "起動 パラメータ/Install")
                        System.Threading.Thread.Sleep(3000)
                    Else
                        Call LogManagement.WriteLog(LogNum, "既にドライバがインストールされているか、メールログオプションが指定されていないので、ドライバはインストールされません")
                    End If
                    Call LogManagement.WriteLog(LogNum, "メッセージ表示起動")
                    Try
                        '注意 異なるカレントディレクトリでは動作しないことがある。
                        Shell("""" & klib.GetAppPath & "\RbtMsgU.exe"" -i AUD_Rebt.txt", AppWinStyle.NormalFocus)
                    Catch ex As Exception
                        Call LogManagement.WriteLog(LogNum, "メッセージ表示　起動失敗")
                    End Try
                Else
                    Call LogManagement.WriteLog(LogNum, "メールオプションを有効にしませんでした。オートアップデートではメールドライバは組み込まれません（SOXBOXを除く）")
                End If
                ' Application.Exit returns to this method, so End is what stops the process before
                ' the countdown code below.
                Application.Exit()
                End
            End If
            TimeOut = TimeOut - 1
            If TimeOut < 0 Then
                ' Substring match, so any process whose name contains this text counts; only then
                ' is the second program forced to start.
                If klib.IsRunning("SYTAREXPkSys") = True Then
                    Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch 強制起動")
                    Try
                        Shell("""" + klib.GetAppPath + "\NpLaunch.exe"" """ + klib.GetAppPath + "\SYTAREXPkUSA.exe""", AppWinStyle.NormalFocus)
                    Catch ex As Exception
                        Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch SYTAREXPkUSA.exe起動失敗")
                    End Try
                    Timer1.Enabled = False
                    System.Threading.Thread.Sleep(3000)
                    Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch アップデート終了、SYTAREXPkUSA起動")
                End If
                Try
                    ' The flag file is deleted whether or not the program was started, so the next
                    ' run does not wait again; a missing file is ignored.
                    Kill(FlgPath)
                Catch ex As Exception
                End Try
                Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch タイムアウト、アップデートフラグ消去")
                Application.Exit()
                End
            End If
            Threading.Thread.Sleep(1000)
        Loop
	End Sub
	''' <summary>
	''' Sends command &amp;H69 once a second until SendCommandExtMod returns nonzero, sharing
	''' TimeOut with Main_Job so it gets whatever countdown remains; both the success and timeout
	''' exits end the process.
	''' </summary>
	Private Sub Main_Job_DelCrypt()
		Dim Ret As Integer = 0
        While Ret = 0
            Ret = ExtModComm.SendCommandExtMod(&H69, 0)
			TimeOut = TimeOut - 1
			If TimeOut < 0 Then
				Call LogManagement.WriteLog(LogNum, "SYTAREXPkUSA-Launch-DelCrypt タイムアウト")
				Application.Exit()
				End
			End If
            System.Threading.Thread.Sleep(1000)
        End While
        Application.Exit()
        End
    End Sub
End Class
