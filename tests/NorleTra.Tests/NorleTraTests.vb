Imports System.IO
Imports Xunit

''' <summary>
''' NorleTra (002) in its four modes, picked by the exe's name. A mode that reaches klib.getVersion
''' (kernel32) ends there on these machines.
''' </summary>
Public Class NorleTraTests
    ''' <summary>
    ''' With an update waiting in UPDATE/OperationV, the ICCIPL mode must move it into the program
    ''' folder, empty the update folder, delete the leftover files, remove IPLEXEC and run both
    ''' installers, all within a minute.
    ''' </summary>
    <Fact>
    Public Sub IplMovesTheUpdateInAndRunsTheInstallers()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "Agent/ICCIPL.exe")
            R.StandIns("Agent/AlnoNoH.exe", "IPLEXEC/setup.exe")
            R.Write("UPDATE/OperationV/new.txt", "new")
            ' Log/keep only makes sure a Log folder exists and is not checked later, while the
            ' other three names must be gone after the run.
            For Each Name In {"Packet.dll", "wpcap.dll", "NowUD.flg", "Log/keep"}
                R.Write("Agent/" & Name, "")
            Next
            Assert.True(R.Start("Agent/ICCIPL.exe").WaitForExit(60000))
            Assert.Equal("new", R.Read("Agent/new.txt"))
            Assert.Empty(Directory.GetFiles(R.Path_("UPDATE/OperationV")))
            For Each Name In {"Packet.dll", "wpcap.dll", "NowUD.flg"}
                Assert.False(File.Exists(R.Path_("Agent/" & Name)), Name)
            Next
            Assert.False(Directory.Exists(R.Path_("IPLEXEC")))
            ' The log fixes the order of the calls: IPLEXEC's setup.exe first, then AlnoNoH.exe
            ' with -setAUDstat 700, each line ending in a bare line feed.
            Assert.Equal("setup.exe" & vbLf & "AlnoNoH.exe -setAUDstat 700" & vbLf, R.Read("StandIn.log"))
        End Using
        ' A program folder named Operation832 takes UPDATE\Operation832.
        Using R As New AppRun()
            R.Install("NorleTra.exe", "Operation832/ICCIPL832.exe")
            R.Write("Operation832/Log/keep", "")
            R.Write("UPDATE/Operation832/new.txt", "832")
            Assert.True(R.Start("Operation832/ICCIPL832.exe").WaitForExit(60000))
            Assert.Equal("832", R.Read("Operation832/new.txt"))
        End Using
    End Sub

    ''' <summary>
    ''' File read and written in place of the power registry key; the first AutoUpdate run seeds
    ''' HiberbootEnabled as 1 here and expects 0 afterwards.
    ''' </summary>
    Private Const PowerKey As String = "Registry/LocalMachine/system/controlset001/control/session manager/power/values.xml"

    <Fact>
    Public Sub AutoUpdateTurnsFastStartupOffAndFlagsTheUpdate()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "AutoUp.exe")
            ' No peer is accepted on this port, so this run is checked only through files and the
            ' update log.
            R.Settings(AppRun.FreePort())
            R.Write(PowerKey, "<values><value name=""HiberbootEnabled"" type=""int"">1</value></values>")
            R.Start("AutoUp.exe").WaitForExit(60000)
            Assert.Contains("type=""int"">0</value>", R.Read(PowerKey))
            ' The state found before the change is saved as hsupOn, and NowUD.flg is written as
            ' well.
            Assert.Equal("hsupOn", R.Read("fstup_stat_restore.cfg"))
            Assert.True(File.Exists(R.Path_("NowUD.flg")))
            Assert.Contains("高速スタートアップの設定が有効です", R.Read("Log/UpDate.log"))
        End Using
        ' REBOOTIPL_UPDATEMODE in PkAgent.cfg: no flag for the other modules.
        Using R As New AppRun()
            R.Install("NorleTra.exe", "AutoUp.exe")
            ' This run has no power values file, so the log reports the missing key, and the
            ' REBOOTIPL_UPDATEMODE=1 line is what keeps NowUD.flg from being written.
            R.Write("PkAgent.cfg", "REBOOTIPL_UPDATEMODE=1" & vbCrLf)
            R.Start("AutoUp.exe").WaitForExit(60000)
            Assert.False(File.Exists(R.Path_("NowUD.flg")))
            Assert.Contains("高速スタートアップのレジストリキーがありません", R.Read("Log/UpDate.log"))
            Assert.Contains("「NowUD.flg」の書込みを行いません", R.Read("Log/UpDate.log"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallMakesTheShortcuts()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "ICCINSTALL.exe")
            R.StandIns("MakeSC.exe")
            R.Write("PkAgent.Cfg", "MAKESHORTCUT=1" & vbCrLf)
            R.Start("ICCINSTALL.exe").WaitForExit(60000)
            Dim Calls As String = R.Read("StandIn.log")
            Assert.Contains("MakeSC.exe /nv /sall パソコン警備隊 /makeg", Calls)
            ' The second expected call embeds AppDir with a backslash before Licences.exe, so the
            ' match depends on AppDir's exact spelling.
            Assert.Contains("MakeSC.exe /nv /sall パソコン警備隊\ライセンスの管理.lnk /x " & R.AppDir & "\Licences.exe", Calls)
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRunsOnlyWithItsArgument()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "ICCUNINSTALL.exe")
            ' Without /UnInstallOperation the exe must still exit within a minute but leave no
            ' NowUninstall.DAT; the second start, given the argument, must write it.
            Assert.True(R.Start("ICCUNINSTALL.exe").WaitForExit(60000))
            Assert.False(File.Exists(R.Path_("Data/NowUninstall.DAT")))
            R.Start("ICCUNINSTALL.exe", "/UnInstallOperation").WaitForExit(90000)
            Assert.True(File.Exists(R.Path_("Data/NowUninstall.DAT")))
            Assert.Contains("アンインストール処理開始", R.Read("Log/UpDate.log"))
        End Using
    End Sub

    <Fact>
    Public Sub PkAgentCfgSetsTheDisplayLanguage()
        ' Runs in the test process with no install: InitStatus resets the shared Setting values to
        ' Disp_Lang 1, then reading a temporary config with DISP_LANG=2 must change it despite the
        ' GUIVIEWMODE line before it.
        NorleTra.Setting.InitStatus()
        Assert.Equal(1, NorleTra.Setting.Disp_Lang)
        Dim Cfg As String = Path.GetTempFileName()
        File.WriteAllText(Cfg, "GUIVIEWMODE=1" & vbCrLf & "DISP_LANG=2" & vbCrLf)
        NorleTra.Setting.ReadUniConfigFile(Cfg)
        File.Delete(Cfg)
        Assert.Equal(2, NorleTra.Setting.Disp_Lang)
    End Sub
End Class
