Imports System.IO
Imports Xunit

''' <summary>
''' The agent's listener binds to the host name's first address, which is 127.0.0.1 only inside a
''' private network namespace: tests/run runs the tests there, with a veth pair for a MAC address.
''' </summary>
Public Class AlnoNoTests
    ''' <summary>An install pointed at a server stand-in on Port; the listener on Port + 1.</summary>
    Private Shared Function NewInstall(ByRef Port As Integer, Optional SendInterval As Integer = 3600) As AppRun
        ' Install copies AlnoNo.exe into a fresh temporary folder. FreePort returns a port whose
        ' next port was also free, so the listener can take Port + 1.
        Dim R As New AppRun()
        R.Install("AlnoNo.exe")
        Port = AppRun.FreePort()
        ' ICCWDSet.cfg names the server port and the listener port, and the two .conf files below
        ' send the log-on monitor and SIA to the same server port.
        R.Settings(Port, Port + 1)
        R.Write("LogOnOffMonitor.conf", "# stand-in server" & vbCrLf & "RemoteHost=127.0.0.1" & vbCrLf & "RemotePort=" & Port & vbCrLf & "ConnectionTimeOut=30" & vbCrLf)
        ' With the default SendInterval of 3600, SIAM sleeps an hour before its first SIA run, so
        ' most tests never see SIA connect.
        R.Write("SIA.conf", "SendInterval=" & SendInterval & vbCrLf & "RemoteHost=127.0.0.1" & vbCrLf & "RemotePort=" & Port & vbCrLf)
        Return R
    End Function

    Private Shared Function Records(Server As List(Of String)) As String()
        SyncLock Server
            Return Server.Where(Function(L) L.StartsWith("<- PowerMonitor:")).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub SendsTheStartUpSequenceKeyedByTheMacAndDeletesItsFiles()
        Dim Port As Integer
        Using R = NewInstall(Port)
            ' The shutdown 25 s before the last log-off heartbeat is moved to one second after it.
            R.Write("Data\LogOff.dat", "2026-12-14 10:00:30" & vbCrLf)
            ' The SU line is the start-up and the SD line is the shutdown that the agent moves
            ' past the log-off heartbeat.
            R.Write("Data\StartUp.dat", "SU2026-12-14 09:00:00" & vbCrLf & "SD2026-12-14 10:00:05" & vbCrLf)
            Dim Server = R.Server(Port)
            R.Start("AlnoNo.exe")
            Assert.True(AppRun.WaitFor(Function() AppRun.Said(Server, "<- Close connection"), 30), String.Join(vbLf, Server) & R.Read("Log\LogOnOffMonitor.log"))
            Dim Sequence = Records(Server)
            Assert.Equal(4, Sequence.Length)
            ' The key has the form of the first adapter's MAC as NICs_INFO gives it: six
            ' upper-case hex pairs joined by "-".
            Assert.Matches("^<- PowerMonitor:Type=10001;Key=([0-9A-F]{2}-){5}[0-9A-F]{2};TimeStamp=2026-12-14 10:00:30;Operation=LogOff$", Sequence(0))
            Assert.EndsWith(";TimeStamp=2026-12-14 09:00:00;Operation=StartUp", Sequence(1))
            ' 10:00:30 plus one second gives 10:00:31, and the expected text has an unpadded
            ' minute ("10:0:31"), so zero-padding the minute would fail this check.
            Assert.EndsWith(";TimeStamp=2026-12-14 10:0:31;Operation=ShutDown", Sequence(2))
            Assert.EndsWith(";Operation=LogOn", Sequence(3))
            Assert.True(AppRun.Said(Server, "-> StartUpSequenceRecorded"))
            Assert.False(File.Exists(R.Path_("Data\LogOff.dat")))
            Assert.False(File.Exists(R.Path_("Data\StartUp.dat")))
        End Using
    End Sub

    <Fact>
    Public Sub ItsTimerWritesTheHeartbeatAndStartsVeldeFenOncePerUpdateFlag()
        Dim Port As Integer
        Using R = NewInstall(Port)
            ' Each tick starts DevCtl through NpLaunch and ICCPMon before it looks for NowUD.flg.
            For Each Helper In {"NpLaunch.exe", "ICCPMon.exe"}
                ' Copies of /bin/true exit 0 at once, so the ticks get past the launch of these
                ' helpers.
                R.Run("cp", "-L /bin/true " & Helper).WaitForExit()
            Next
            R.StandIns("VeldeFen.exe")
            R.Start("AlnoNo.exe")
            Assert.True(AppRun.WaitFor(Function() R.Read("Data\LogOff.dat") <> "", 30), R.Read("Log\LogOnOffMonitor.log"))
            ' The heartbeat's time is checked against the last 10 s, so the timer must have
            ' written it since start.
            Assert.InRange(CDate(R.Read("Data\LogOff.dat").Trim()), Now.AddSeconds(-10), Now)
            Dim VeldeFenRuns = Function() R.Read("StandIn.log").Split(CChar(vbLf)).Count(Function(L) L = "VeldeFen.exe")
            R.Write("NowUD.flg", "")
            Assert.True(AppRun.WaitFor(Function() VeldeFenRuns() = 1, 20), R.Read("Log\LogOnOffMonitor.log"))
            ' After 3 s with the flag still present the count stays 1: a flag that remains does
            ' not relaunch.
            Threading.Thread.Sleep(3000)
            Assert.Equal(1, VeldeFenRuns())
            File.Delete(R.Path_("NowUD.flg"))
            ' The pause lets ticks see the flag gone before it is made again, which must give a
            ' second launch.
            Threading.Thread.Sleep(3000)
            R.Write("NowUD.flg", "")
            Assert.True(AppRun.WaitFor(Function() VeldeFenRuns() = 2, 20))
        End Using
    End Sub

    <Fact>
    Public Sub ListenerAnswersTheManagerAndAppliesAPushedUpdate()
        Dim Port As Integer
        Using R = NewInstall(Port)
            Dim Files As String = R.Path_("Files")
            Directory.CreateDirectory(Files)
            File.WriteAllText(Path.Combine(Files, "f.txt"), "new f")
            ' The update folder holds the new f.txt and an AgUd.xml naming it for a COPY into
            ' AlnoNo.exe's install.
            Call New UpdateXml().Add(Files, "f.txt", "COPY").Save(Path.Combine(Files, "AgUd.xml"), "AlnoNo.exe")
            Dim Server = R.Server(Port)
            ' Under a double-byte code page (936 here), a line of Japanese text leaves the session as it was.
            R.Env("LANG") = "zh_CN.UTF-8"
            R.Start("AlnoNo.exe")
            ' The manager connects to the agent's listener on Port + 1. Send gets no reply, while
            ' each Ask below expects the given answer.
            Using Manager = Peer.Connect(Port + 1)
                Manager.Send("お知らせ")
                Assert.Equal("ALive", Manager.Ask("PING"))
                Assert.Equal("WatchDocUpdate", Manager.Ask("HALLO"))
                Assert.Equal("WatchDocUpdate", Manager.Ask("MC_AUTOUPDATE"))
                Assert.Equal("ACK_DNTREQSEND", Manager.Ask("DNTREQSEND"))
                Assert.Equal("AutoUpdate", Manager.Ask("ExecuteUpdate"))
                ' A file whose bytes do not match the MD5 of its FileInfo line is dropped unanswered.
                Manager.Offer(Path.Combine(Files, "f.txt"), UpdateXml.MD5Of({0}))
                ' The rejection is seen only through the MD5 line in WatchDog.log, and Temp must
                ' still lack the file.
                Assert.True(AppRun.WaitFor(Function() R.Read("Log\WatchDog.log").Contains("MD5"), 10))
                Assert.False(File.Exists(R.Path_("Temp\f.txt")))
                ' With the correct MD5, f.txt is received into Temp, and then AgUd.xml follows it.
                Manager.Offer(Path.Combine(Files, "f.txt"))
                Manager.Offer(Path.Combine(Files, "AgUd.xml"))
                Assert.Equal("new f", R.Read("Temp\f.txt"))
                ' Ending the update makes the agent apply it and report SUCCESS to the server,
                ' after which f.txt is in the install folder.
                Assert.Equal("ByeNSessionClose", Manager.Ask("WatchDocUpdate finished"))
            End Using
            Assert.True(AppRun.WaitFor(Function() AppRun.Said(Server, "<- WDUpdateStatus SUCCESS"), 30))
            Assert.Equal("new f", R.Read("f.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsTakePortsPastAShortAndTheSendIntervalDefaultsToTenMinutes()
        ' These calls run inside the test process, so the files are written beside the test
        ' binaries. 40000 is past a Short's 32767.
        File.WriteAllText(Path.Combine(AppRun.BinDir, "LogOnOffMonitor.conf"), "RemotePort=40000" & vbCrLf)
        File.WriteAllText(Path.Combine(AppRun.BinDir, "SIA.conf"), "RemotePort=40001" & vbCrLf & "SendInterval=5" & vbCrLf)
        Dim Monitor = AlnoNo.ConfFileManagement.GetConf(1)
        Assert.Equal(40000, Monitor.RemotePort)
        ' With no SendInterval, the count-down is 600 s, which is ten minutes.
        Assert.Equal(600, Monitor.SendCountDown)
        Dim Sia = AlnoNo.ConfManagement.GetConf_SIAM(1)
        Assert.Equal(40001, Sia.RemotePort)
        Assert.Equal(5, Sia.SendCountDown)
    End Sub

    <Fact>
    Public Sub SizesKeepTheirRoundedValue()
        ' 3 * 1048576 gives exactly 3 MB with no decimal, and 1536 is 1.5 * 1024, which gives 1.5
        ' KB.
        Assert.Equal("3 MB", AlnoNo.Declaretion.HFormat(3 * 1048576, 1))
        Assert.Equal("1.5 KB", AlnoNo.Declaretion.HFormat(1536, 1))
    End Sub

    <Fact>
    Public Sub TheMemoryStatusIsMeasuredBeforeKernel32IsAsked()
        ' SIA's total memory: the structure's length is set, then kernel32 is asked, which these machines lack.
        Assert.Throws(Of DllNotFoundException)(Function() AlnoNo.MemoryInfo.StrGetMem())
    End Sub

    <Fact>
    Public Sub AnUpdateWithoutItsXmlIsReportedAsFailed()
        Dim Port As Integer
        Using R = NewInstall(Port)
            Dim Server = R.Server(Port)
            R.Start("AlnoNo.exe")
            Using Manager = Peer.Connect(Port + 1)
                ' Without an AgUd.xml offered first, finishing the update must be reported as
                ' FAILED.
                Assert.Equal("ByeNSessionClose", Manager.Ask("WatchDocUpdate finished"))
            End Using
            Assert.True(AppRun.WaitFor(Function() AppRun.Said(Server, "<- WDUpdateStatus FAILED"), 30))
        End Using
    End Sub

    <Fact>
    Public Sub DriveStatusGoesToDvcStatusTxt()
        Dim Port As Integer
        Using R = NewInstall(Port)
            R.Start("AlnoNo.exe")
            Using Manager = Peer.Connect(Port + 1)
                ' DevCtl is then told through user32, which ends the session here.
                Manager.Send("DNTDataInfo:" & Peer.Drives)
                Assert.True(AppRun.WaitFor(Function() R.Read("DvcStatus.txt").Contains("</User>"), 20))
            End Using
            Dim Status As String = R.Read("DvcStatus.txt")
            ' Drives are written in letter order, so A comes before Z.
            Assert.True(Status.IndexOf("<DriveLetter> A </DriveLetter>") < Status.IndexOf("<DriveLetter> Z </DriveLetter>"))
            Assert.Contains("<DriveLetter> Z </DriveLetter>" & vbCrLf & vbTab & vbTab & "<DevType> 2 </DevType>" & vbCrLf & vbTab & vbTab & "<WriteMode> Enable </WriteMode>", Status)
        End Using
    End Sub

    <Fact>
    Public Sub AfterASelfUpdateItReportsSuccess()
        Dim Port As Integer
        Using R = NewInstall(Port)
            Dim Server = R.Server(Port)
            ' The switch is spelled as the agent expects it. With it, the agent reports SUCCESS on
            ' start.
            R.Start("AlnoNo.exe", "-MySeflUpDate")
            Assert.True(AppRun.WaitFor(Function() AppRun.Said(Server, "<- WDUpdateStatus SUCCESS"), 30))
        End Using
    End Sub

    <Fact>
    Public Sub SiamStartsTheInventoryAtItsInterval()
        Dim Port As Integer
        ' SendInterval 3 makes SIAM sleep 3 s, then log "SIA起動" to AlnoNo.log and start SIA.
        Using R = NewInstall(Port, SendInterval:=3)
            Dim Server = R.Server(Port)
            R.Start("AlnoNo.exe")
            ' SIA connects, then reads the OS through kernel32, which ends the run on this machine.
            Assert.True(AppRun.WaitFor(Function() R.Read("Log\Sysinfo.log").Contains("Start Connection"), 30))
            Assert.Contains("SIA起動", R.Read("Log\AlnoNo.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownRecordsTheProcessesThatSiaSendsLater()
        ' ProInfo's StreamWriter does not create Data, so Data and Log are made first where the
        ' in-process calls write.
        Directory.CreateDirectory(Path.Combine(AppRun.BinDir, "Data"))
        Directory.CreateDirectory(Path.Combine(AppRun.BinDir, "Log"))
        AlnoNo.LogManagement.InitLogManagement(5, "AlnoNo", 10000, 1)
        ' DevCtl is told to stop through user32, which these machines lack.
        Assert.ThrowsAny(Of Exception)(Sub() AlnoNo.startup.ProcessEndingJob())
        Assert.Contains("終了処理をおこなっています", File.ReadAllText(Path.Combine(AppRun.BinDir, "Log", "AlnoNo.log")))
        ' The entries are read after the throw, so the test holds only while the process list is
        ' written before the step that fails. EnumProInfoLog returns "" at the end of the file.
        AlnoNo.ProInfo.OpenRefProInfo()
        Dim Entries As New List(Of String)
        Dim Entry As String = AlnoNo.ProInfo.EnumProInfoLog()
        While Entry <> ""
            Entries.Add(Entry)
            Entry = AlnoNo.ProInfo.EnumProInfoLog()
        End While
        AlnoNo.ProInfo.CloseRefProInfo()
        ' The list was written by this very process, so its own name must be among the entries.
        Assert.Contains(Entries, Function(E) E.StartsWith("ProcessName=" & Process.GetCurrentProcess().ProcessName & ";TimeStamp="))
    End Sub
End Class
