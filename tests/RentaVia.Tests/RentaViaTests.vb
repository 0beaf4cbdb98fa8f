Imports System.IO
Imports Xunit

Public Class RentaViaTests
    ''' <summary>
    ''' The exe name is used both for the installed copy and for the update list's ModuleName, and
    ''' each test serves its list as AgUd832.xml.
    ''' </summary>
    Const Exe As String = "RentaVia832.exe"

    ''' <summary>An install of RentaVia832.exe pointed at a server stand-in that serves Files.</summary>
    Private Shared Function NewInstall(ByRef Port As Integer, ByRef Files As String) As AppRun
        ' Port and the Files folder come back by reference, so callers declare both before the
        ' Using line; Files starts empty for each test to fill before R.Server serves it.
        Dim R As New AppRun()
        R.Install("RentaVia.exe", Exe)
        Port = AppRun.FreePort()
        R.Settings(Port)
        Files = R.Path_("Files")
        Directory.CreateDirectory(Files)
        Return R
    End Function

    <Fact>
    Public Sub UpdateSessionDownloadsAndAppliesTheUpdate()
        Dim Port As Integer, Files As String = Nothing
        Using R = NewInstall(Port, Files)
            File.WriteAllText(Path.Combine(Files, "f.txt"), "new f")
            File.WriteAllText(Path.Combine(Files, "g.txt"), "new g")
            ' A backup copy of a file the agent does not have yet just copies it.
            Call New UpdateXml().Add(Files, "f.txt", "COPY").Add(Files, "g.txt", "COPYBAK").Save(Path.Combine(Files, "AgUd832.xml"), Exe)
            ' The server is started only after the files and AgUd832.xml are in place.
            Dim Server = R.Server(Port, Files)
            ' Short-lived processes come and go while the update lists the running ones.
            R.Run("sh", "-c ""while :; do /bin/true; done""")
            Assert.True(R.Start(Exe).WaitForExit(60000))
            ' The COPYBAK entry leaves g.txt in Temp as well as in the program folder.
            Assert.Equal("new g", R.Read("Temp\g.txt"))
            Assert.Equal("new f", R.Read("f.txt"))
            Assert.Equal("new g", R.Read("g.txt"))
            Assert.True(File.Exists(R.Path_("NowUD.flg")))
            ' Each line is asserted on its own so a failure names the missing one.
            For Each Line In {"<- WatchDocUpdate", "<- WatchDocUpdate recieved", "<- ByeNSessionClose"}
                Assert.True(AppRun.Said(Server, Line), Line)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AFileWithTheWrongMD5FailsTheUpdateAndReportsIt()
        Dim Port As Integer, Files As String = Nothing
        Using R = NewInstall(Port, Files)
            File.WriteAllText(Path.Combine(Files, "f.txt"), "new f")
            File.WriteAllText(Path.Combine(Files, "g.txt"), "new g")
            ' The first group goes through; the second one's failure fails the update.
            Call New UpdateXml().Add(Files, "g.txt", "COPY").Add(Files, "f.txt", "COPY", "0123456789abcdef0123456789abcdef", Group:=1).Save(Path.Combine(Files, "AgUd832.xml"), Exe)
            Dim Server = R.Server(Port, Files)
            Assert.True(R.Start(Exe).WaitForExit(60000))
            ' f.txt's MD5 does not match its contents, so group 1 fails; g.txt from group 0 stays
            ' copied while f.txt and NowUD.flg must be absent.
            Assert.True(AppRun.Said(Server, "<- WDUpdateStatus FAILED"))
            Assert.Equal("new g", R.Read("g.txt"))
            Assert.False(File.Exists(R.Path_("f.txt")))
            Assert.False(File.Exists(R.Path_("NowUD.flg")))
        End Using
    End Sub

    <Fact>
    Public Sub AfterASelfUpdateItReportsSuccessAndACopyMySelfEntryHandsOverToMyselfUpdate()
        Dim Port As Integer, Files As String = Nothing
        Using R = NewInstall(Port, Files)
            R.StandIns("myselfupdate.exe")
            ' The entry names the agent's own exe with CopyMySelf, and "-" leaves its MD5 empty.
            Call New UpdateXml().Add(Files, Exe, "CopyMySelf", "-").Save(Path.Combine(Files, "AgUd832.xml"), Exe)
            Dim Server = R.Server(Port, Files)
            ' On failure the message carries the watchdog log and every recorded server line.
            Assert.True(R.Start(Exe, "-MySeflUpDate").WaitForExit(60000), R.Read("Log\WatchDog.log") & String.Join(vbLf, Server))
            Assert.True(AppRun.Said(Server, "<- WDUpdateStatus SUCCESS"))
            Assert.Contains("<ModuleName>" & Exe & "</ModuleName>", R.Read("MyselfUpdate.xml"))
            Assert.Contains("<CommandLine>-MySeflUpDate</CommandLine>", R.Read("MyselfUpdate.xml"))
            ' After exit, myselfupdate.exe must be called within ten seconds with the program
            ' folder's myselfupdate.xml as its only argument.
            Assert.True(AppRun.WaitFor(Function() R.Read("StandIn.log") = "myselfupdate.exe " & R.AppDir & "\myselfupdate.xml" & vbLf, 10), R.Read("StandIn.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AnswersTheServersCommands()
        Dim Port As Integer, Files As String = Nothing
        Using R = NewInstall(Port, Files)
            ' Under a double-byte code page (936 here), a line of Japanese text leaves the session as it was.
            R.Env("LANG") = "zh_CN.UTF-8"
            ' The listener opens before the agent starts; the commands below are answered one line
            ' each in this order.
            Using Manager = Peer.Accept(Port, Sub() R.Start(Exe))
                Manager.Send("お知らせ")
                Assert.Equal("WatchDocUpdate", Manager.Ask("Hallo"))
                Assert.Equal("ALive", Manager.Ask("PING"))
                Assert.Equal("WatchDocUpdate", Manager.Ask("MC_AUTOUPDATE"))
                Assert.Equal("ACK_DNTREQSEND", Manager.Ask("DNTREQSEND"))
                Assert.Equal("AutoUpdate", Manager.Ask("ExecuteUpdate"))
                ' A file named outside %TEMP% is refused: no go-ahead comes before PING's answer.
                Manager.Send("FileInfo:FileName=../evil.txt;FileLength=3;MD5=;")
                Assert.Equal("ALive", Manager.Ask("PING"))
                ' Nor does a file whose bytes do not match its MD5 get one after it arrives.
                File.WriteAllText(Path.Combine(Files, "x.txt"), "x")
                ' The MD5 given is that of a single zero byte, which cannot match x.txt, so Offer
                ' sends the bytes without waiting for a reply.
                Manager.Offer(Path.Combine(Files, "x.txt"), UpdateXml.MD5Of({0}))
                Assert.Equal("ALive", Manager.Ask("PING"))
                Assert.False(File.Exists(R.Path_("Temp\x.txt")))
                ' Peer.Drives lists Z first, so the index check below shows A is written before Z
                ' in DvcStatus.txt.
                Manager.Send("DNTDataInfo:" & Peer.Drives)
                ' DevCtl is then told through user32, which ends the session here.
                Assert.True(AppRun.WaitFor(Function() R.Read("DvcStatus.txt").Contains("</User>"), 20))
            End Using
            Dim Status As String = R.Read("DvcStatus.txt")
            ' Z's codes 2 and enabled become DevType 2 and Enable, A's 3 and 0 become DevType 3
            ' and Disable, each line indented by two tabs with CRLF endings.
            Assert.True(Status.IndexOf("<DriveLetter> A </DriveLetter>") < Status.IndexOf("<DriveLetter> Z </DriveLetter>"))
            Assert.Contains(vbTab & vbTab & "<DriveLetter> Z </DriveLetter>" & vbCrLf & vbTab & vbTab & "<DevType> 2 </DevType>" & vbCrLf & vbTab & vbTab & "<WriteMode> Enable </WriteMode>", Status)
            Assert.Contains("<DriveLetter> A </DriveLetter>" & vbCrLf & vbTab & vbTab & "<DevType> 3 </DevType>" & vbCrLf & vbTab & vbTab & "<WriteMode> Disable </WriteMode>", Status)
        End Using
    End Sub

    <Fact>
    Public Sub ARunningRentaViaManProcEndsIt()
        Dim Port As Integer, Files As String = Nothing
        Using R = NewInstall(Port, Files)
            Dim P = R.Start(Exe)
            ' No server is started on Port, so the test waits for the connection error in the
            ' watchdog log and checks that the agent is still running.
            Assert.True(AppRun.WaitFor(Function() R.Read("Log\WatchDog.log").Contains("接続エラー"), 30))
            Assert.False(P.WaitForExit(3000))
            ' A native process running under the name RentaViaManProc must make the agent exit
            ' within 20 seconds and log its forced end.
            R.Native("/bin/sleep", "RentaViaManProc", "60")
            Assert.True(P.WaitForExit(20000))
            Assert.Contains("終了指示の為、強制終了します", R.Read("Log\WatchDog.log"))
        End Using
    End Sub
End Class
