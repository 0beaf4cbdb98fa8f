Imports System.IO
Imports Xunit

Public Class VeldeFenTests
    ''' <summary>
    ''' Log text written while NowUD.flg still exists; the tests wait for it to know the program has
    ''' reached its waiting loop.
    ''' </summary>
    Const Waiting As String = "アップデート終了確認中"

    Private Shared Function NewInstall() As AppRun
        Dim R As New AppRun()
        R.Install("VeldeFen.exe")
        ' Calls to both helper exes are recorded in StandIn.log, which the tests read.
        R.StandIns("NpLaunch.exe", "RbtMsgU.exe")
        Return R
    End Function

    <Fact>
    Public Sub WaitsForTheUpdateFlagThenStartsTheAgent()
        Using R = NewInstall()
            R.Write("NowUD.flg", "")
            Dim P = R.Start("VeldeFen.exe")
            Assert.True(AppRun.WaitFor(Function() R.Read("Log\UpDate.log").Contains(Waiting), 30))
            ' Two seconds with the flag present and nothing logged show the launch waits on the
            ' flag, not on a fixed delay.
            Threading.Thread.Sleep(2000)
            Assert.Equal("", R.Read("StandIn.log"))
            File.Delete(R.Path_("NowUD.flg"))
            Assert.True(P.WaitForExit(40000))
            ' Once the flag is gone, NpLaunch.exe is called twice, SYS before USA, each with the
            ' full path in the program folder.
            Assert.Equal("NpLaunch.exe " & R.AppDir & "\SYTAREXPkSYS.exe" & vbLf &
                         "NpLaunch.exe " & R.AppDir & "\SYTAREXPkUSA.exe" & vbLf, R.Read("StandIn.log"))
            Assert.True(File.Exists(R.Path_("autoupdate_exec.flg")))
            Dim Log As String = R.Read("Log\UpDate.log")
            ' No mail driver and option 0 lead the program to leave the mail option off.
            Assert.Contains("メールドライバがインストールされていないと判断", Log)
            Assert.Contains("メールオプションが設定されていないと判断 = 0", Log)
            Assert.Contains("メールオプションを有効にしませんでした", Log)
        End Using
    End Sub

    <Fact>
    Public Sub OemOneDecidesOnTheMailOption()
        ' Mail option off: no driver install, only the notice.
        Using R = NewInstall()
            VeldeFen.CryJob.WritePkOptionCrp(R.Path_("PkOpt.Cfg"), "Xnf01")
            Assert.True(R.Start("VeldeFen.exe").WaitForExit(40000))
            Assert.Contains("ドライバはインストールされません", R.Read("Log\UpDate.log"))
            ' RbtMsgU.exe with -i AUD_Rebt.txt must be the last recorded call within ten seconds
            ' of exit.
            Assert.True(AppRun.WaitFor(Function() R.Read("StandIn.log").EndsWith("RbtMsgU.exe -i AUD_Rebt.txt" & vbLf), 10))
        End Using
        ' Mail option on and no driver: the installer is started through shell32 (Windows only).
        Using R = NewInstall()
            VeldeFen.CryJob.WritePkOptionCrp(R.Path_("PkOpt.Cfg"), "Anf01")
            R.Start("VeldeFen.exe")
            ' The process is not waited on, since this branch goes through shell32; only the log
            ' line with 1 is awaited.
            Assert.True(AppRun.WaitFor(Function() R.Read("Log\UpDate.log").Contains("メールオプションが設定されていると判断 = 1"), 40), R.Read("Log\UpDate.log"))
            Assert.DoesNotContain("ドライバはインストールされません", R.Read("Log\UpDate.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ForceStartsTheAgentWhenIccIplOutlastsTheTimeOut()
        Using R = NewInstall()
            R.Write("NowUD.flg", "")
            ' Processes named ICCIPL and SYTAREXPkSys are kept alive for ten minutes, so the
            ' program must time out within five, clear NowUD.flg and force-start only
            ' SYTAREXPkUSA.
            R.Native("/bin/sleep", "ICCIPL", "600")
            R.Native("/bin/sleep", "SYTAREXPkSys", "600")
            Assert.True(R.Start("VeldeFen.exe").WaitForExit(300000))
            Assert.Equal("NpLaunch.exe " & R.AppDir & "\SYTAREXPkUSA.exe" & vbLf, R.Read("StandIn.log"))
            Assert.Contains("SYTAREXPkUSA-Launch 強制起動", R.Read("Log\UpDate.log"))
            Assert.Contains("タイムアウト、アップデートフラグ消去", R.Read("Log\UpDate.log"))
            Assert.False(File.Exists(R.Path_("NowUD.flg")))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondCopyExitsAtOnce()
        Using R = NewInstall()
            R.Write("NowUD.flg", "")
            R.Start("VeldeFen.exe")
            ' NowUD.flg holds the first copy in its wait loop; the second must exit within 20
            ' seconds and log the double-start message.
            Assert.True(AppRun.WaitFor(Function() R.Read("Log\UpDate.log").Contains(Waiting), 30))
            Assert.True(R.Start("VeldeFen.exe").WaitForExit(20000))
            Assert.Contains("二重起動防止処理", R.Read("Log\UpDate.log"))
        End Using
    End Sub

    <Fact>
    Public Sub LogRotatesPastItsSizeKeepingTheNewestFiles()
        ' Runs in the test process against the real app path's Log folder, so earlier Rot files
        ' are deleted first.
        Dim LogDir As String = Path.Combine(VeldeFen.klib.GetAppPath(), "Log")
        Directory.CreateDirectory(LogDir)
        For Each F In Directory.GetFiles(LogDir, "Rot*")
            File.Delete(F)
        Next
        VeldeFen.LogManagement.InitLogManagement(9, "Rot", 1, 2)
        For i As Integer = 1 To 40
            VeldeFen.LogManagement.WriteLog(9, "line " & i & New String("x"c, 40))
            If i = 30 Then Threading.Thread.Sleep(1100)
        Next
        ' One live log and one rotated file (NumLogs 2), the older rotation deleted.
        Assert.Equal(1, Directory.GetFiles(LogDir, "Rot.????.??.??.??.??.??.log").Length)
        ' The live log keeps the plain base name, Rot.log.
        Assert.True(File.Exists(Path.Combine(LogDir, "Rot.log")))
    End Sub
End Class
