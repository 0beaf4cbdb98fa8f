Imports System.IO
Imports Xunit

''' <summary>
''' NorleTra (005), started through Form1; the exe's name picks the mode. A mode that reaches
''' klib's GetVersionExA (kernel32) ends there on these machines.
''' </summary>
Public Class NorleTra5Tests
    <Fact>
    Public Sub UninstallRunsOnlyWithItsArgumentAndDropsGblBrg()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "ICCUNINSTALL.exe")
            ' File read and written in place of the gblbrg service key; it must survive the plain
            ' start, and its whole folder must be gone once /UnInstallOperation runs.
            Dim GblBrg As String = "Registry/LocalMachine/system/currentcontrolset/services/gblbrg/values.xml"
            R.Write(GblBrg, "<values><value name=""Start"" type=""int"">2</value></values>")
            Assert.True(R.Start("ICCUNINSTALL.exe").WaitForExit(60000))
            Assert.False(File.Exists(R.Path_("Data/NowUninstall.DAT")))
            Assert.True(File.Exists(R.Path_(GblBrg)))
            R.Start("ICCUNINSTALL.exe", "/UnInstallOperation").WaitForExit(60000)
            Assert.True(File.Exists(R.Path_("Data/NowUninstall.DAT")))
            Assert.False(Directory.Exists(Path.GetDirectoryName(R.Path_(GblBrg))))
        End Using
    End Sub

    <Fact>
    Public Sub InstallMakesTheShortcuts()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "ICCINSTALL.exe")
            R.StandIns("MakeSC.exe")
            ' No PkAgent.Cfg is written here, yet the makeg shortcut call is still expected and
            ' the update log must name mode 1.
            R.Start("ICCINSTALL.exe").WaitForExit(60000)
            Assert.Contains("MakeSC.exe /nv /sall パソコン警備隊 /makeg", R.Read("StandIn.log"))
            Assert.Contains("設定を行います モード=1", R.Read("Log/UpDate.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AutoUpdateReportsFailedWithoutDevmonAndWaitRebootAfterReplacingAnOldOne()
        Using R As New AppRun()
            R.Install("NorleTra.exe", "AutoUp.exe")
            Dim Port As Integer = AppRun.FreePort()
            R.Settings(Port)
            ' Under a double-byte code page (936 here), a line of Japanese text before Hallo leaves
            ' the session as it was.
            R.Env("LANG") = "zh_CN.UTF-8"
            Dim P As Process = Nothing
            ' The listener is open before AutoUp.exe starts, so its first connection cannot be
            ' missed; P is set inside the starter and waited on only after the session is
            ' disposed.
            Using Server = Peer.Accept(Port, Sub() P = R.Start("AutoUp.exe"))
                Server.Send("お知らせ")
                ' With no devmon.dll the agent answers Hallo with FAILED, then Bye is sent before
                ' the process is expected to exit.
                Assert.Equal("WDUpdateStatus FAILED", Server.Ask("Hallo"))
                Server.Send("Bye")
            End Using
            Assert.True(P.WaitForExit(60000))
            Assert.Contains("Devmon.dllが見つかりません", R.Read("Log/UpDate.log"))
        End Using
        Using R As New AppRun()
            R.Install("NorleTra.exe", "AutoUp.exe")
            ' Any file with a version resource below 6 counts as an old devmon.dll.
            R.Install("StandIn.exe", "devmon.dll")
            ' Both packages exist; afterwards devmnew.dl_ must hold xp, the XP package's text.
            R.Write("devmnew.dl_", "old")
            R.Write("devmnewXP.dl_", "xp")
            R.Write("Temp/dm.txt", "dm")
            ' The update list in Temp copies dm.txt into the program folder, its MD5 taken from
            ' the file written just above.
            Call New UpdateXml().Add(R.Path_("Temp"), "dm.txt", "COPY").Save(R.Path_("Temp/AgudDMXP.xml"), "AutoUp.exe")
            Dim Port As Integer = AppRun.FreePort()
            R.Settings(Port)
            Dim Server = R.Server(Port)
            Assert.True(R.Start("AutoUp.exe").WaitForExit(60000))
            Assert.True(AppRun.Said(Server, "<- WDUpdateStatus WAIT_REBOOT"))
            Assert.Equal("dm", R.Read("dm.txt"))
            Assert.Equal("xp", R.Read("devmnew.dl_"))
        End Using
    End Sub
End Class
