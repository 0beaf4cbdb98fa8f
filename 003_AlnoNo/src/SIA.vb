' Collects a description of this machine and sends it to a remote server over a line-based TCP
' exchange. The collected data covers the OS, CPU, memory, disks, network adapters, installed
' applications with their licence records, extra lines and spooled lines, stored in List2 as
' "Type=n;..." lines. frmSIA_Load drives one run: it reads the configuration, claims the shared
' smTCPConnect flag and connects, fills List2 in a fixed order, and only then starts
' StartConnection. StartConnection passes each received line to the protocol handler, which
' answers from List2 and ends the read loop through CloseConnection and KeepOn. Spool files are
' deleted only when GeneralError is still False at close, so any error keeps them for a later run.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.Environment
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Timers

Public Class SIA
#Region "Common definitions"
    Private Const LogNum As Integer = 3

    ''' <summary>
    ''' Of these, mode is only ever set to MINIMIZED, and the protocol handler acts only in that
    ''' mode.
    ''' </summary>
    Private Const PROTOCOL_MESSAGE_EXCHANGE As Short = 0
    Private Const WAITING_FILE_LENGTH As Short = 1
    Private Const FILE_TRANSFER As Short = 2
    Private Const GET_SYSINFO As Short = 3
    Private Const MINIMIZED As Short = 0
    Private Const MAXIMIZED As Short = 1

    Private mode As Short
    Private start_file_transfer As Boolean
    Private FileLenght As Integer
    Private TotalBytesTrasnfered As Integer
    Private FileName As String
    Private FormState As Short

    ''' <summary>
    ''' Entries 1..NumOfFiles hold the full paths of the spool files loaded into List2; index 0 is
    ''' unused.
    ''' </summary>
    Private SpoolInfoList As String()
    Private NumOfFiles As Short
    ''' <summary>
    ''' Class-level counter used by the deletion loop in CloseConnection.
    ''' </summary>
    Private i As Short

    Private StartTime As DateTime
    Private GeneralError As Boolean

    Private strLastUserName As String
    ''' <summary>
    ''' Filled by GetComputerName; the computer name is the text before the first Chr(0).
    ''' </summary>
    <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Dim strComputerBuffer As String
    Private strUserBuffer As String = Space(1024)
    Private strComputerName As String
    Private mOS As OSInfo
    Private RegKey As RegistryEntry

    ''' <summary>
    ''' Index 1 is the OS itself and 2..MaxAppl are uninstall-registry entries; index 0 is unused.
    ''' </summary>
    Private SystemAppl() As Appl
    Private NoAppl As Boolean
    Private MaxAppl As Short
    Private UserNameStr As String

    Private NetRead As StreamReader
    Private BinNetRead As BinaryReader
    Private NetWrite As StreamWriter
    Private tcpClient As New TcpClient

    ''' <summary>
    ''' List1 records received messages, while List2 holds the outgoing lines in the order
    ''' SendPCInfo sends them.
    ''' </summary>
    Private List1 As ListCmp
    Private List2 As ListCmp
    Private Timer1 As Timers.Timer

    Public Options As Conf

    ''' <summary>
    ''' Lines built from type 11 licence records, with nExtra counting the filled slots;
    ''' LoadSystemInfo appends them after the fixed system lines.
    ''' </summary>
    Private aryExtraVal() As String
    Private nExtra As Integer

    Public Declare Function GetUserNameA Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Public Sub frmSIA_Load()
        WatchDebug(6, "SysInfo_Start")
        Timer1 = New Timers.Timer
        Timer1.Enabled = False
        AddHandler Timer1.Elapsed, New ElapsedEventHandler(AddressOf Timer1_Tick)

        List1 = New ListCmp
        List2 = New ListCmp

        strComputerBuffer = Space(1024)

        PreviousLogMessage = ""
        GeneralError = False
        mode = MINIMIZED
        Timer1.Enabled = False
        Timer1.Interval = 10000  'Controllo temporizzato ogni 10 secondi

        ' GetConf replaces the whole Options value, so these defaults last only until it returns.
        Options.ActivateLog = True
        Options.MaxLogFiles = 1
        Options.LogMaxSize = 0
        Options = GetConf(LogNum)

        InitLogManagement(3, "Sysinfo", Options.LogMaxSize, Options.MaxLogFiles)

        ' The connection time-out in Timer1_Tick is measured from here, so it includes the flag
        ' wait and the data loading as well as the exchange.
        StartTime = Now

        ' A zero result means the wait timed out or the connect failed; both shared flags are
        ' reset here because StartConnection will not run.
        If init_StartConnection() = 0 Then
            smTCPConnect = 0
            smStartSIA = 1
        End If

        ' The order matters: LoadUserAppl matches licence records against the SystemAppl entries
        ' loaded first, and it sets UserNameStr and aryExtraVal, which LoadSystemInfo reads.
        LoadSysAppl()
        WriteLog(LogNum, "End **** Sys Appl loaded")

        LoadUserAppl()
        WriteLog(LogNum, "End **** User Appl loaded")

        LoadSystemInfo()
        WriteLog(LogNum, "End **** User SysInfo loaded")

        ' Spool lines go after all system lines in List2, and their file paths are recorded for
        ' deletion at close.
        LoadSpoolInfo()
        WriteLog(LogNum, "End **** User Spool loaded")

        WriteLog(LogNum, "Info loaded")

        ' The last line SendPCInfo sends, after every collected line.
        List2.Items.Add("All data sended")
        ' Without a connection there is no exchange, and the spool files stay for the next run.
        If tcpClient.Connected Then StartConnection()
    End Sub
#End Region

    ''' <summary>
    ''' Returns 1 when the flag was claimed and the connect succeeded, and 0 on time-out or connect
    ''' failure.
    ''' </summary>
    Private Function init_StartConnection() As Integer
        Dim t As Integer = 1
        WatchDebug(6, "SysInfo_StartConnectin init")
        Dim CanStartSIA As Integer
        CanStartSIA = 1
        Dim Sem_cntr As Integer
        Sem_cntr = 60
        ' The shared flag is polled once per second. Sem_cntr runs from 60 down past 0, so the
        ' wait gives up after about 61 seconds and returns 0 without connecting. The flag is
        ' claimed in the same step that finds it free.
        Do While Interlocked.CompareExchange(smTCPConnect, 1, 0) <> 0
            Application.DoEvents()
            Thread.Sleep(1000)
            Sem_cntr = Sem_cntr - 1
            If (Sem_cntr < 0) Then
                CanStartSIA = 0
                Exit Do
            End If
            WatchDebug(6, "SysInfo_SM_Wait")

        Loop
        If CanStartSIA = 0 Then
            ' On time-out smTCPConnect was never claimed, so only smStartSIA is set here.
            smStartSIA = 1
            WatchDebug(6, "SysInfo_SMTimeOut")
            t = 0
            Return t
        End If
        ' The flag is claimed now. StartConnection clears it again when the exchange ends.
        WriteLog(LogNum, "Start Connection")
        Try
            ' Each write may block for at most 60000 ms, while reads have no time-out and rely on
            ' Timer1 closing the client.
            tcpClient.SendTimeout = 60000
            tcpClient.Connect(Options.RemoteHost, Options.RemotePort)
        Catch ex As Exception
            WriteLog(LogNum, Options.RemoteHost & ":" & Options.RemotePort & "に接続出来ませんでした")
            ' LoadSpoolInfo has not run yet, so NumOfFiles is still zero and this close deletes no
            ' spool file.
            CloseConnection()
            t = 0
        End Try
        Return t
    End Function
    Private Sub StartConnection()

        WriteLog(LogNum, "Communication Start")
        ' The connection time-out runs while the server is being talked to.
        Timer1.Enabled = True
        Try
            ' The reader decodes with StreamReader's default UTF-8, while the writer uses the
            ' system ANSI code page through Encoding.Default.
            Dim reader As StreamReader = New StreamReader(tcpClient.GetStream())
            Dim writer As StreamWriter = New StreamWriter(tcpClient.GetStream, Encoding.Default)
            Dim trasferdata As String
            NetRead = reader
            NetWrite = writer
            KeepOn = True

            ' One server line per pass. When the client is closed by Timer1 or the stream ends,
            ' the read or the Length check throws and control lands in the Catch.
            Do
                Application.DoEvents()
                Thread.Sleep(100)

                trasferdata = reader.ReadLine()
                If (trasferdata.Length > 0) Then
                    SYTAREXAgentProtocol(trasferdata.ToCharArray, trasferdata.Length())
                End If

            Loop While KeepOn

            ' Reached only after CloseConnection has set KeepOn to False, for example on a "Bye"
            ' message.
            reader.Close()
            writer.Close()

        Catch ex As Exception
            WriteLog(LogNum, Options.RemoteHost & ":" & Options.RemotePort & "通信中のエラーです")
            ' Nothing was acknowledged, so the spool files are kept.
            GeneralError = True
            CloseConnection()
        End Try
        tcpClient.Close()
        WriteLog(LogNum, "セマフォOff、SysInfoEnd")

        ' Runs on both the normal and the error path, so the shared flags are always released once
        ' the exchange ends.
        smTCPConnect = 0
        smStartSIA = 1

    End Sub

    ''' <summary>
    ''' Set True when the exchange starts and False by CloseConnection, which ends the read loop
    ''' after the current line.
    ''' </summary>
    Private KeepOn As Boolean

    ''' <summary>
    ''' May run more than once in one run, from the protocol handler, the Catch or the timer.
    ''' Deletion depends only on GeneralError at the time of the call.
    ''' </summary>
    Private Sub CloseConnection()
        ' Errors from a missing or locked spool file are skipped, so the remaining files and the
        ' KeepOn reset are still reached.
        On Error Resume Next

        Timer1.Enabled = False
        If GeneralError = False Then
            WriteLog(LogNum, "RemoveFileCnt =" & NumOfFiles)
            For i = 1 To NumOfFiles
                On Error Resume Next
                Kill(SpoolInfoList(i))
                WriteLog(LogNum, "Removing file " & SpoolInfoList(i))
            Next
        End If

        KeepOn = False
        WatchDebug(6, "SysInfo_Close")
    End Sub

    ''' <summary>
    ''' Runs every 10 seconds on a thread-pool thread while the read loop blocks. Now is later than
    ''' StartTime, so the difference is negative and Abs is taken; with ConnectionTimeOut 120, a
    ''' tick 130 seconds after StartTime closes the connection.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.Timers.ElapsedEventArgs)
        If Math.Abs(DateDiff(DateInterval.Second, Now, StartTime)) > Options.ConnectionTimeOut Then
            WriteLog(LogNum, "Connection Timed Out")
            GeneralError = True
            CloseConnection()
            ' Closing the client ends the read that waits for the server.
            tcpClient.Close()
        End If
    End Sub

    ''' <summary>
    ''' Answer to "Send me PCInfo": a header line, then every List2 line in list order.
    ''' </summary>
    Private Sub SendPCInfo()
        Dim t As Short

        SendData("Sending PCInfo")
        For t = 0 To List2.Items.Count() - 1
            SendData(List2.Items.Item(t))
        Next t

    End Sub
    Private Sub SendData(ByVal data As String)
        ' Flushing each line sends it at once instead of leaving it in the writer's buffer while
        ' the server waits.
        NetWrite.WriteLine(data)
        NetWrite.Flush()
        WriteLog(LogNum, "Sending -> " & data)
    End Sub

    ''' <summary>
    ''' Handles one received line; bytesTotal is its character count.
    ''' </summary>
    Private Sub SYTAREXAgentProtocol(ByVal Buffer As Char(), ByVal bytesTotal As Object)
        Dim b(bytesTotal - 1) As Byte
        Dim t As Short
        For t = 0 To bytesTotal - 1
            b(t) = AscW(Buffer(t)) And &HFF
        Next

        Dim message As String
        ' Lines longer than 100 characters are dropped without an answer and without setting
        ' GeneralError.
        If (bytesTotal > 100) And (mode = MINIMIZED) Then
            Exit Sub
        End If
        message = ""
        If (mode = MINIMIZED) Then
            For t = 0 To bytesTotal - 1
                ' Codes 32 to 128 are kept, and a line feed is skipped. Any other code rejects the
                ' whole line and sets GeneralError, so the spool files survive the run.
                If (Asc(Buffer(t)) >= 32 And Asc(Buffer(t)) <= 128) Then
                    message = message + Buffer(t)
                ElseIf (Asc(Buffer(t)) = 10) Then
                    'Must ignore
                Else
                    WriteLog(LogNum, "Recived a malformed command containg a non printable character - ascii code is : " & Str(Asc(Buffer(t))))
                    GeneralError = True
                    message = ""
                    Exit Sub
                End If
            Next t

            List1.Items.Add(" 受け取る <- " & message)
            WriteLog(LogNum, " 受け取る <- " & message)
            ' Exact-match commands. "Hallo" gets "Ready to send PCInfo", and "Send me PCInfo" gets
            ' the full list.
            If (message = "Send me PCInfo") Then
                SendPCInfo()
            End If
            If (message = "Hallo") Then
                SendData("Ready to send PCInfo")
            End If
            If (message = "Bye") Then
                CloseConnection()
                List1.Items.Clear()
            End If
            If (message = "Server Terminated") Then
                WriteLog(LogNum, "Server Terminated")
                GeneralError = True
                CloseConnection()
                List1.Items.Clear()
            End If
            ' GeneralError is set before the close request, so the spool files are kept even if
            ' the server then says "Bye".
            If (message = "Error updating DB") Then
                GeneralError = True
                SendData("Close connection")
            End If
            ' A clean acknowledgement only asks the server to close; the files are deleted when
            ' the following "Bye" reaches CloseConnection with GeneralError still False.
            If (message = "OK PCInfo recieved") Then
                SendData("Close connection")
                Exit Sub
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads every spool file in the Data folder below the program path into List2, with each line
    ''' prefixed "Type=3;", and records the file paths for deletion.
    ''' </summary>
    Private Sub LoadSpoolInfo()
        On Error GoTo Err
        WriteLog(LogNum, "start load spool info")

        Dim NuovaRiga As String
        Dim Path As String
        Dim LastFileName As String
        Dim FNum As Integer
        Path = VB6.GetPath() & "\Data\"
        ReDim SpoolInfoList(0)
        ' Archive is added to the normal-file search, and each later Dir$() call continues this
        ' same enumeration, so no other Dir call may run inside the loop.
        LastFileName = Dir$(Path & "SIA.????.??.??.??.??.??.dat", FileAttribute.Archive)
        NumOfFiles = 0
        While (LastFileName <> "")
            If ((LastFileName <> ".") And (LastFileName <> "..")) Then
                If ((GetAttr(Path & LastFileName) And FileAttribute.Directory) <> FileAttribute.Directory) Then
                    NumOfFiles = NumOfFiles + 1
                    ReDim Preserve SpoolInfoList(NumOfFiles)
                    FNum = FreeFile()
                    FileOpen(FNum, Path & LastFileName, OpenMode.Input)
                    While EOF(FNum) = False
                        NuovaRiga = LineInput(FNum)
                        List2.Items.Add("Type=3;" & NuovaRiga)
                    End While
                    Dim FNumArr(0) As Integer
                    FNumArr(0) = FNum
                    FileClose(FNumArr)

                    SpoolInfoList(NumOfFiles) = Path & LastFileName
                    WriteLog(LogNum, "Loading spool info file: " & Path & LastFileName)
                End If
            End If

            LastFileName = Dir$()
        End While
        WriteLog(LogNum, "end load spool info")
        Exit Sub
' Lines already added to List2 stay there. GeneralError keeps every spool file on disk, and
' SpoolInfoList is emptied.
Err:
        WriteLog(LogNum, "Error loading spoolinfo from file " _
            & Path & "SIA.????.??.??.??.??.??.dat - Error: " & Err.Description)
        GeneralError = True
        List1.Items.Clear()
        ReDim SpoolInfoList(0)
        Exit Sub
    End Sub

    Private Sub LoadSystemInfo()
        Dim NICSInfo As NICs_INFO
        Dim NicNum As Short
        Dim t As Short
        Dim NewRegEntry As String
        Dim TempNICS As NIC_Info
        Dim FirstStr As String
        WriteLog(LogNum, "init CPU Info")
        InitCPU()
        WriteLog(LogNum, "init Disk Info")
        LoadDisksInfo()
        ' Both lines take the text up to the first Chr(0) that GetComputerName leaves in the fixed
        ' buffer.
        GetComputerName(strComputerBuffer, Len(strComputerBuffer))
        strComputerName = Left((strComputerBuffer), InStr(1, strComputerBuffer, Chr(0)) - 1)
        strComputerName = Left((strComputerBuffer), InStr(1, strComputerBuffer, Chr(0)) - 1)

        WriteLog(LogNum, "GetUserName")
        strLastUserName = Environment.UserName

        WriteLog(LogNum, "InitOSInfo")
        GetOSInfo()

        WriteLog(LogNum, "InitNICsInfo")
        NICSInfo = New NICs_INFO
        NICSInfo.Init(3)
        WriteLog(LogNum, "End Init NICs Info")
        Dim TempNICsNT As NICs_INFO_NT
        ' An empty key triggers the NT4 adapter scan. If that also yields no key, the program ends
        ' and nothing is sent.
        If (NICSInfo.GetKey() = "") Then
            TempNICsNT = New NICs_INFO_NT
            TempNICsNT.LoadNIC_Info_NT4(NICSInfo)
            If NICSInfo.GetKey() = "" Then
                WriteLog(LogNum, "Cannot get mac address - program aborted")
                Me.Close()
                End
            End If
        End If

        ' The key is the first List2 entry, because the two loaders that run before this add
        ' nothing to List2.
        List2.Items.Add("Type=0;Key=" & LTrim(RTrim(NICSInfo.GetKey())))
        WriteLog(LogNum, "End Get Key")
        List2.Items.Add("Type=1;Operating System=" & LTrim(RTrim(StrGetOSName())))
        WriteLog(LogNum, "End Get OsName")
        List2.Items.Add("Type=1;OS Major Version=" & LTrim(RTrim(StrGetOSMajorVersion())))
        WriteLog(LogNum, "End Get Os Major Version")
        List2.Items.Add("Type=1;OS Minor Version=" & LTrim(RTrim(StrGetOSMinorVersion())))
        WriteLog(LogNum, "End Get Os Minor Version")
        List2.Items.Add("Type=1;Build Number=" & LTrim(RTrim(StrGetOSBuildNumber())))
        WriteLog(LogNum, "End Get Os Build Number")
        List2.Items.Add("Type=1;Service Pack=" & LTrim(RTrim(StrServicePack())))
        WriteLog(LogNum, "End Get Os Service Pack")
        WriteLog(LogNum, "get IE Info")
        ReadRegistry(Registry.LocalMachine, "SOFTWARE\Microsoft\Internet Explorer", "Version", NewRegEntry)
        List2.Items.Add("Type=1;IE Version=" & NewRegEntry)
        ReadRegistry(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings", "MinorVersion", NewRegEntry)
        List2.Items.Add("Type=1;IE Minor Version=" & NewRegEntry)
        ' UserNameStr holds a whole type 1 record from Licences.dat, or this default when none was
        ' read.
        If UserNameStr = "" Then
            UserNameStr = "Type=1;User Name=無し;"
        End If
        ' Drops the record's last character, the trailing ';'; "Type=1;User Name=X;" becomes
        ' "Type=1;User Name=X".
        List2.Items.Add(Left(LTrim(RTrim(UserNameStr)), Len(LTrim(RTrim(UserNameStr))) - 1))
        List2.Items.Add("Type=1;Last User=" & LTrim(RTrim(strLastUserName)))
        List2.Items.Add("Type=1;Computer Name=" & LTrim(RTrim(strComputerName)))
        List2.Items.Add("Type=1;Number of CPU=" & LTrim(RTrim(GetNumberOfProcessor())))
        List2.Items.Add("Type=1;CPU Name=" & LTrim(RTrim(GetCPUName())))
        List2.Items.Add("Type=1;CPU Vendor=" & LTrim(RTrim(StrGetCPUVendor())))
        List2.Items.Add("Type=1;CPU Speed=" & LTrim(RTrim(StrGetCPUSpeed())) & " MHz")
        List2.Items.Add("Type=1;CPU Family=" & LTrim(RTrim(StrGetCPUFamily())))
        List2.Items.Add("Type=1;CPU Model=" & LTrim(RTrim(StrGetCPUModel())))
        List2.Items.Add("Type=1;CPU Stepping=" & LTrim(RTrim(StrGetCPUStepping())))
        List2.Items.Add("Type=1;Total Memory=" & LTrim(RTrim(StrGetMem())))
        List2.Items.Add("Type=1;SYTAREX Agent Version=2.2.0")

        If (nExtra > 0) Then
            For t = 0 To nExtra - 1
                List2.Items.Add(aryExtraVal(t))
            Next t
        End If

        WriteLog(LogNum, "get WorkGroup Info")
        ' Windows 95, 98 and ME take the 16-bit workgroup lookup, and every other OS looks the
        ' workgroup up by computer name.
        If OldOS() = True Then
            List2.Items.Add("Type=1;Workgroup=" & LTrim(RTrim(GetWorkGroupWin16())))
        Else
            List2.Items.Add("Type=1;Workgroup=" & LTrim(RTrim(GetWorkGroupName(LTrim(RTrim(strComputerName))))))
        End If

        WriteLog(LogNum, "get NICS Info")
        TempNICS = New NIC_Info
        ' Adapters are indexed from 0, while disks and applications below are indexed from 1 and
        ' share NicNum as their counter.
        For t = 0 To NICSInfo.getNumOfNics - 1
            TempNICS = CType(NICSInfo.NICS.GetValue(t), NIC_Info)
            List2.Items.Add("Type=4;Description=" & TempNICS.GetDescription() & ";IP Address=" & TempNICS.GetIPAddress() & ";NetMask=" & TempNICS.GeNetMask() & ";MAC Address=" & TempNICS.GetMACAddress())
        Next t
        WriteLog(LogNum, "get Disk Info")
        For NicNum = 1 To GetNumOfDisks()
            List2.Items.Add("Type=5;DiskDrive=" & GetDiskInfo(NicNum).DriveLetter & ";DiskPath=" & LTrim(RTrim(GetDiskInfo(NicNum).DrivePath)) & ";DiskType=" & LTrim(RTrim(Str(GetDiskInfo(NicNum).DriveType))) & ";StrTotalBytes=" & GetDiskInfo(NicNum).StrTotal & ";StrUsedBytes=" & GetDiskInfo(NicNum).StrUsed & ";StrFreeBytes=" & GetDiskInfo(NicNum).StrFree & ";TotalBytes=" & LTrim(RTrim(Str(GetDiskInfo(NicNum).TotalBytes))) & ";UsedBytes=" & LTrim(RTrim(Str(GetDiskInfo(NicNum).UsedBytes))) & ";FreeBytes=" & LTrim(RTrim(Str(GetDiskInfo(NicNum).FreeBytes))))
        Next
        ' NoAppl is True only after a read error other than file-not-found in LoadUserAppl; the
        ' list then sends no Type=2 lines. Each line looks like
        ' "Type=2;Application=Name;Licence=L;LicenceInputDate=D;ApplType=2;".
        If NoAppl = False Then
            For NicNum = 1 To MaxAppl
                List2.Items.Add( _
                    "Type=2;Application=" & LTrim(RTrim(SystemAppl(NicNum).ApplName)) _
                    & LTrim(RTrim(";Licence=" & SystemAppl(NicNum).Licence) _
                    & ";LicenceInputDate=" & SystemAppl(NicNum).Date_Renamed _
                    & ";ApplType=" & SystemAppl(NicNum).ApplType _
                    & ";"))
            Next
        End If

        ' The log is opened before enumeration and closed after it. EnumProInfoLog returns the
        ' next entry on each call and an empty string when done.
        Call OpenRefProInfo()

        FirstStr = EnumProInfoLog()
        Do While FirstStr <> ""
            List2.Items.Add("Type=16;" & FirstStr)
            FirstStr = EnumProInfoLog
        Loop
        Call CloseRefProInfo()

        WriteLog(LogNum, "End get Info")

    End Sub

    ''' <summary>
    ''' Keeps only A-Z and 0-9 from the uppercased OS name, so "Windows 98 SE" becomes "WINDOWS98SE"
    ''' and matches WINDOWS98.
    ''' </summary>
    Private Function OldOS() As Boolean
        Dim OSName As String
        Dim t As Short
        Dim pos As Short
        Dim s As String
        s = ""
        Dim a As Byte
        OSName = UCase(LTrim(RTrim(StrGetOSName())))

        For t = 1 To Len(OSName)
            a = Asc(Mid(OSName, t, 1))
            If ((a > 64 And a < 91) Or (a > 47 And a < 58)) Then
                s = s & Mid(OSName, t, 1)
            End If
        Next

        pos = InStr(1, s, "WINDOWS95")
        If pos > 0 Then
            OldOS = True
        Else
            pos = InStr(1, s, "WINDOWS98")
            If pos > 0 Then
                OldOS = True
            Else
                pos = InStr(1, s, "WINDOWSME")
                If pos > 0 Then
                    OldOS = True
                Else
                    OldOS = False
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Applies Data\Licences.dat to SystemAppl. A type 1 line is the user record, a type 2 line
    ''' gives an application's licence fields, and a type 11 line becomes an extra line.
    ''' </summary>
    Private Sub LoadUserAppl()
        Dim e As Integer
        Dim Varstr As String
        Dim ApplName As String
        Dim Date_Renamed As String
        Dim Licence As String
        Dim ApplType As String

        ' Starts with five slots. After each extra line the array is resized to nExtra, so the
        ' slot nExtra is always free for the next one.
        ReDim aryExtraVal(4)
        nExtra = 0

        On Error GoTo Err
        NoAppl = False
        Dim FNum As Integer
        FNum = FreeFile()
        FileOpen(FNum, VB6.GetPath() & "\Data\Licences.dat", OpenMode.Input)
        Do While EOF(FNum) = False
            Varstr = LineInput(FNum)
            Select Case Val(GetRecordType(Varstr))
                Case 1
                    UserNameStr = Varstr
                Case 2
                    ApplName = GetApplName(Varstr)
                    Licence = GetApplLicence(Varstr)
                    Date_Renamed = GetDate(Varstr)
                    ApplType = GetApplType(Varstr)
                Case 11
                    aryExtraVal(nExtra) = LoadExtraInfo(Varstr)
                    nExtra = nExtra + 1
                Case Else
                    WriteLog(LogNum, "ファイルの形式が無効です")
            End Select

            If nExtra > 0 Then
                ReDim Preserve aryExtraVal(nExtra)
            End If
            ' The match uses the values of the last type 2 line, so after a type 11 or unknown
            ' line the same values are applied again. Only the first SystemAppl entry with that
            ' name is updated.
            If Val(GetRecordType(Varstr)) <> 1 Then
                For e = 1 To MaxAppl
                    If ApplName = SystemAppl(e).ApplName Then
                        SystemAppl(e).Licence = Licence
                        SystemAppl(e).Date_Renamed = Date_Renamed
                        SystemAppl(e).ApplType = ApplType

                        Exit For
                    End If
                Next
            End If
        Loop

        Dim FNumArr(0) As Integer
        FNumArr(0) = FNum
        FileClose(FNumArr)
        Exit Sub
Err:
        ' Error 53 is VB's file-not-found: without a licence file the application list is still
        ' sent, while other read errors suppress it.
        If Err.Number <> 53 Then
            NoAppl = True
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns the text from "ExtraColumn" up to the line's last character.
    ''' "Type=11;ExtraColumn1=abc;" gives pos 9 and length 16, so the result is
    ''' "Type=1;ExtraColumn1=abc".
    ''' </summary>
    Private Function LoadExtraInfo(ByRef s As String) As String
        Dim pos As Integer
        pos = InStr(s, "ExtraColumn")
        LoadExtraInfo = "Type=1;" & Mid(s, pos, Len(s) - pos)
    End Function

    ''' <summary>
    ''' Entry 1 is the running OS with type "1" and today's date. Each uninstall subkey with a
    ''' non-empty DisplayName and SystemComponent equal to 0 is appended with type "2" and the date
    ''' "null".
    ''' </summary>
    Private Sub LoadSysAppl()
        Dim t As Short
        Dim NewRegEntry As String
        Dim IsSysComp As Integer
        Dim ApplCount As Short
        GetOSInfo()
        ReDim Preserve SystemAppl(1)
        ApplCount = 1
        SystemAppl(ApplCount).ApplName = LTrim(RTrim(StrGetOSName()))
        SystemAppl(ApplCount).Licence = "無し"
        SystemAppl(ApplCount).Date_Renamed = Format(Now(), "yyyy/MM/dd")
        SystemAppl(ApplCount).ApplType = "1"

        RegKey = New RegistryEntry
        If RegKey.Init(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\") = 0 Then
            For t = 1 To RegKey.GetNumOfKeys
                ReadRegistry(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + RegKey.GetKeyValue(t), "DisplayName", NewRegEntry)
                IsSysComp = CInt(LTrim(RTrim(CStr(getdword(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + RegKey.GetKeyValue(t), "SystemComponent")))))
                If NewRegEntry <> "" And IsSysComp = 0 Then
                    ApplCount = ApplCount + 1
                    ReDim Preserve SystemAppl(ApplCount)
                    SystemAppl(ApplCount).ApplName = LTrim(RTrim(NewRegEntry))
                    SystemAppl(ApplCount).Licence = "無し"
                    SystemAppl(ApplCount).ApplType = "2"
                    SystemAppl(ApplCount).Date_Renamed = "null"

                End If
            Next t
        End If
        MaxAppl = ApplCount
    End Sub

    ''' <summary>
    ''' Takes the text between "Type=" and the next ';'. For "Type=2;ApplName=Foo;", pos2 is 6 and
    ''' pos1 is 7, so the result is "2". The value must be closed by a ';'.
    ''' </summary>
    Private Function GetRecordType(ByRef s As String) As String
        Dim pos1 As Short
        Dim pos2 As Short
        pos2 = (InStr(1, s, "Type=") + Len("Type="))
        pos1 = InStr(pos2, s, ";")
        GetRecordType = Left(Right(s, Len(s) - pos2 + 1), pos1 - pos2)
    End Function

    ''' <summary>
    ''' Same extraction as GetRecordType, for the "ApplName=" field.
    ''' </summary>
    Private Function GetApplName(ByRef s As String) As String
        Dim pos1 As Short
        Dim pos2 As Short
        pos2 = (InStr(1, s, "ApplName=") + Len("ApplName="))
        pos1 = InStr(pos2, s, ";")
        GetApplName = Left(Right(s, Len(s) - pos2 + 1), pos1 - pos2)
    End Function

    Private Function GetApplLicence(ByRef s As String) As String
        Dim pos1 As Short
        Dim pos2 As Short
        pos2 = (InStr(1, s, "Licence=") + Len("Licence="))
        pos1 = InStr(pos2, s, ";")
        GetApplLicence = Left(Right(s, Len(s) - pos2 + 1), pos1 - pos2)
    End Function

    ''' <summary>
    ''' Same extraction for "Date=", which LoadUserAppl stores as the licence input date.
    ''' </summary>
    Private Function GetDate(ByRef s As String) As String
        Dim pos1 As Short
        Dim pos2 As Short
        pos2 = (InStr(1, s, "Date=") + Len("Date="))
        pos1 = InStr(pos2, s, ";")
        GetDate = Left(Right(s, Len(s) - pos2 + 1), pos1 - pos2)
    End Function

    Private Function GetApplType(ByRef s As String) As String
        Dim pos1 As Short
        Dim pos2 As Short
        pos2 = (InStr(1, s, "ApplType=") + Len("ApplType="))
        pos1 = InStr(pos2, s, ";")
        GetApplType = Left(Right(s, Len(s) - pos2 + 1), pos1 - pos2)
    End Function


    Private Sub Close()

    End Sub

End Class
