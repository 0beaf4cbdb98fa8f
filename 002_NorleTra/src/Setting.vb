Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.ServiceProcess

Module Setting
    ''' <summary>
    ''' GetVersionExN is bound to the ANSI entry point, so the structure below is marshalled with
    ''' one-byte characters. The caller must put the structure's size in dwOSVersionInfoSize before
    ''' the call, as SetReg2 does.
    ''' </summary>
    Declare Function GetVersionExN Lib "Kernel32.dll" Alias "GetVersionExA" (ByRef o As OSVERSIONINFOEX) As Integer
    ''' <summary>
    ''' ExitProcess ends the process at once with the given exit code. frmSetup_Load uses it to quit
    ''' before any install step when a non-administrator starts an uninstall.
    ''' </summary>
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Integer)

    ''' <summary>
    ''' 156 = five 4-byte Integers (20) + the 128-byte CSD string (148) + three Shorts (6) + two
    ''' Bytes (2). 148 is the same layout without the trailing extended fields. SetReg2 falls back
    ''' to it when the call rejects the larger size.
    ''' </summary>
    Private Const OSVERSIONINFOEX_SIZE As Short = 156
    Private Const OSVERSIONINFO_SIZE As Short = 148
    Private Const VER_PLATFORM_WIN32s As Byte = 0
    Private Const VER_PLATFORM_WIN32_WINDOWS As Byte = 1
    Private Const VER_PLATFORM_WIN32_NT As Byte = 2

    ''' <summary>
    ''' SetReg2 compares wProductType against this value. Any other product type is handled as a
    ''' server-type system there.
    ''' </summary>
    Private Const VER_NT_WORKSTATION As Short = 1
    Private Const VER_NT_DOMAIN_CONTROLLER As Short = 2
    Private Const VER_NT_SERVER As Short = 3

    Private Const VER_SUITE_PERSONAL As Short = &H200
    Private Const VER_SUITE_DATACENTER As Short = &H80
    Private Const VER_SUITE_ENTERPRISE As Short = &H2
    Private Const VER_SUITE_BLADE As Short = &H400

    Private SetupError As Boolean

    ''' <summary>
    ''' The field order and sizes must match the ANSI OSVERSIONINFOEX exactly, because the structure
    ''' is passed ByRef to GetVersionExA. wSuiteMask, wProductType and the service-pack fields are
    ''' only filled when dwOSVersionInfoSize holds 156.
    ''' </summary>
    Public Structure OSVERSIONINFOEX
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public szCSDVersion As String
        Public wServicePackMajor As Short
        Public wServicePackMinor As Short
        Public wSuiteMask As Short
        Public wProductType As Byte
        Public wReserved As Byte
    End Structure

    ''' <summary>
    ''' Runs the whole setup in one pass: it reads the flags, notes whether the ICCWDS Run value
    ''' existed, runs the uninstall steps, then the install steps and the framework check. It ends
    ''' the program with End, so control never returns to the caller.
    ''' </summary>
    Public Sub frmSetup_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim WindowsBits, Param As String

        Dim WindowsDir As String
        Dim IsInst As Object
        Dim IsUnInst As Boolean
        Dim MyFullPath As String, MyName As String
        Dim cnt As Integer




        ' Element 0 of GetCommandLineArgs is the executable's own path. Only its upper-cased file
        ' name is compared below, so any letter case matches, with or without the .exe extension.
        MyFullPath = System.Environment.GetCommandLineArgs()(0)
        MyName = System.IO.Path.GetFileName(MyFullPath)
        MyName = StrConv(MyName, VbStrConv.Uppercase)
        SetupError = False
        ' Command() returns only the arguments, and InStr is a plain substring test. "-install"
        ' does not occur inside "-uninstall", because the dash there is followed by "u", so the
        ' two switches are told apart.
        Param = Command()
        If CShort(InStr(Param, "-install")) > 0 Then
            IsInst = True
        Else
            IsInst = False
        End If
        If CShort(InStr(Param, "-uninstall")) > 0 Then
            IsUnInst = True
        Else
            IsUnInst = False
        End If
        If MyName = "ICCUNINSTALL.EXE" Or MyName = "ICCUNINSTALL" Then
            IsInst = False
            IsUnInst = True
        End If
        ' With neither switch and the default file name, the run counts as an install.
        If IsUnInst = False And IsInst = False Then
            IsInst = True        '指定なしはインストール
        End If
        ' Both flags are then set without condition. Every run therefore uninstalls first and
        ' reinstalls afterwards, whatever the arguments or the file name.
        IsInst = True
        IsUnInst = True

        ' Fills the module-level ProInfo list from the current process table. TerminateApp takes
        ' its own fresh snapshot on every call.
        EnumProcess()

        Dim RestartFlag As Integer
        RestartFlag = 0
        Dim RetStr As String
        ' This read happens before the uninstall steps delete ICCWDS. An empty RetStr is taken to
        ' mean no such Run value existed, and RestartFlag then raises the restart notice at the
        ' end.
        RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS", RetStr)
        If RetStr = "" Then
            RestartFlag = 1
        End If


        If IsUnInst = True Then
            ' When klib.getVersion() returns 1, only the RunServices and Run values are removed.
            ' Any other value requires administrator rights and unregisters the service through
            ' InstallUtil before the Run values are deleted.
            If klib.getVersion() = 1 Then
                StopAgent()   'エージェント停止
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices", "ICCPKS")
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS2")
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS")
            Else
                If AdminCheck.IsAdministrator() = False Then
                    MsgBox("アンインストールは　Administrator 権限をもつユーサーで行ってください")
                    Call ExitProcess(1)
                End If
                StopAgent()   'エージェント停止
                RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\ICCPAService", "DisplayName", RetStr)
                If RetStr <> "" Then
                    ' Shell with window style 6 and Wait=False returns at once. The two waits
                    ' first poll until InstallUtil.exe shows up (at most 60 s) and then until it
                    ' is gone (at most 60 s). Their return codes are not checked.
                    Shell("""" + klib.GetAppPath() + "\InstallUtil.exe""" + " /U " + """" + klib.GetAppPath() + "\ICCPAService.exe" + """", 6, False)
                    WaitWithStartUp("InstallUtil.exe", 60)
                    WaitWithTimeOut("InstallUtil.exe", 60)
                End If

                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS2")
                RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS")
            End If
            ' During uninstall, Licences.dat moves from the Data folder to SystemRoot, and the
            ' install part moves it back, so the licence survives the reinstall. Rename raises
            ' when the source is missing or the target already exists; the empty Catch lets setup
            ' go on.
            Try
                WindowsDir = System.Environment.GetEnvironmentVariable("SystemRoot")
                Rename(klib.GetAppPath() + "\Data\Licences.dat", WindowsDir + "\Licences.dat")
            Catch ex As Exception

            End Try
        End If


        If IsInst Then
            If klib.getVersion() = 1 Then
                ' In the version-1 route the paths are written without quotes. The other route
                ' quotes the watchdog path because the program folder may contain spaces.
                RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices", "ICCPKS", klib.GetAppPath() + "\sytarexPwSvr.exe")
                RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS", klib.GetAppPath() + "\SYTAREXWatchDog.exe")
            Else
                ' Without /U, InstallUtil registers the service. It uses the same start-and-wait
                ' pattern as the uninstall step.
                Shell("""" + klib.GetAppPath() + "\InstallUtil.exe""" + " " + """" + klib.GetAppPath() + "\ICCPAService.exe" + """", 6, False)
                WaitWithStartUp("InstallUtil.exe", 60)
                WaitWithTimeOut("InstallUtil.exe", 60)
                RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS", """" + klib.GetAppPath() + "\SYTAREXWatchDog.exe" + """")
                ' SetPermission writes a batch file and launches it without waiting. The folder
                ' rights may therefore still be changing while the polling below runs.
                SetPermission()
                ' Polls for the service's DisplayName up to 10 times, 1 s apart, and sets cnt to 0
                ' as soon as the value appears. For example, if the value appears on the third
                ' read, only two sleeps (about 2 s) pass. If it never appears, about 10 s pass and
                ' the message below is shown.
                cnt = 10
                Do While cnt > 0
                    Try
                        RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\ICCPAService", "DisplayName", RetStr)
                    Catch ex As Exception
                        RetStr = ""
                    End Try
                    If RetStr = "" Then
                        cnt = cnt - 1
                        System.Threading.Thread.Sleep(1000)
                    Else
                        cnt = 0
                    End If
                Loop
                If RetStr = "" Then
                    MsgBox("パソコン警備隊サービスを登録出来ませんでした。管理者に連絡して下さい")
                End If
                Dim SC As New System.ServiceProcess.ServiceController("ICCPAService")
                SC.Close()
            End If

            ' Puts the licence file back from SystemRoot. It is the counterpart of the move in the
            ' uninstall part, and a missing file is ignored the same way.
            Try
                WindowsDir = System.Environment.GetEnvironmentVariable("SystemRoot")
                Rename(WindowsDir + "\Licences.dat", klib.GetAppPath() + "\Data\Licences.dat")
            Catch ex As Exception

            End Try

            ' Dir with FileAttribute.Directory returns "" when the folder does not exist. Only the
            ' presence of the Framework 1.1 directory under windir is tested.
            WindowsBits = System.Environment.GetEnvironmentVariable("windir")
            WindowsBits = WindowsBits + "\Microsoft.NET\Framework\v1.1.4322"
            If Dir(WindowsBits, FileAttribute.Directory) = "" Then
                MsgBox("FrameWorkがインストールされていません" & vbCrLf & WindowsBits, MsgBoxStyle.OkOnly, "パソコン警備隊設定")
            Else
                If Dir(WindowsBits + "\ngen.exe", FileAttribute.Normal) <> "" Then
                End If
            End If
        End If

        'v7.0.2
        If RestartFlag = 1 Then
            ' Shown only when the ICCWDS Run value was empty before setup began. After the
            ' message, End terminates the program.
            MsgBox("アップデートを有効にするには、再起動が必要です")
            System.Windows.Forms.Application.DoEvents()
        End If

        End
    End Sub

    ''' <summary>
    ''' Returns True when any running process's executable name contains Process, compared
    ''' case-insensitively as a substring. getVersion() 1 walks a Toolhelp snapshot and 2 walks
    ''' EnumProcesses; any other value leaves the result False. On Error Resume Next makes failing
    ''' API calls fall through instead of raising.
    ''' </summary>
    Private Function IsRunning_old(ByRef Process As String) As Boolean
        'プロセスチェック
        On Error Resume Next

        Dim ret As Integer
        Dim cbSize As Integer, cbSizeNeeded As Integer
        Dim maxProcesses As Integer, NumReturned As Integer
        Dim ProcessIDs() As Integer
        Dim j As Integer, hModule As Integer
        Dim cbSize2 As Integer, cbSizeNeeded2 As Integer
        Dim ModuleIDs(200) As Integer
        Dim ModuleName As String
        Dim RetSize As Integer
        Dim i As Integer

        Dim hSnap As Integer, retval As Integer, i2 As Integer
        Dim ProcessArray As PROCESSENTRY32, PrName As String
        Dim ret2 As String

        IsRunning_old = False

        Select Case getVersion()
            Case 1
                ' A zero handle jumps to label 200, so the function returns False without walking
                ' anything.
                hSnap = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0&)
                If hSnap = 0 Then
                    GoTo 200
                End If

                ' dwSize must hold the structure's length before Process32First is called. The
                ' walk continues until Process32Next returns 0, and a match is never cleared, so
                ' one hit makes the result True.
                ProcessArray.dwSize = Len(ProcessArray)
                retval = Process32First(hSnap, ProcessArray)

                While retval <> 0
                    PrName = StrZToStr(ProcessArray.szExeFile)
                    If InStr(1, UCase(PrName), UCase(Process)) > 0 Then
                        IsRunning_old = True
                    End If
                    retval = Process32Next(hSnap, ProcessArray)
                End While

                CloseHandle(hSnap)
            Case 2

                'プロセス ID の一覧を取得
                cbSize = 8
                ' Starts at 8 bytes and doubles until the buffer is larger than the byte count
                ' EnumProcesses reports; a full buffer means the list may have been cut short.
                ' Trace: 8→16; if 16 bytes come back, 16≤16 loops to 32. If 20 bytes come back,
                ' 32>20 and the list fit. The seed value 96 forces the first pass, and
                ' ReDim(cbSize/4) leaves slots 1..cbSize/4 for the IDs.
                cbSizeNeeded = 96
                Do While cbSize <= cbSizeNeeded
                    cbSize = cbSize * 2
                    ReDim ProcessIDs(cbSize / 4)
                    RetSize = EnumProcesses(ProcessIDs(1), cbSize, cbSizeNeeded)
                Loop

                'cbSizeNeeded：取得されたすべてのプロセス （ＰＩＤ）の配列で
                'が返す、バイトの数。 ！必要なバッファの容量を返すとは限らない？

                'プロセス ID から各“イメージ”名を取得
                maxProcesses = cbSizeNeeded / 4
                ' maxProcesses is the reported byte count divided by 4 bytes per ID. IDs are read
                ' from index 1 because EnumProcesses was given ProcessIDs(1) as the start of its
                ' buffer.
                For i = 1 To maxProcesses
                    'プロセスのハンドルをオープン。実行中のすべてのプロセスをエラーを無視しているの
                    'でオープンに失敗する場合がある
                    hModule = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, ProcessIDs(i))
                    ' OpenProcess returns 0 for processes that cannot be opened with query and
                    ' read rights. Those processes are skipped.
                    If hModule <> 0 Then
                        'モジュール名を取得
                        RetSize = EnumProcessModules(hModule, ModuleIDs(1), 200, j)
                        ' Only the first module handle is used, and for EnumProcessModules that is
                        ' the process's executable. GetModuleFileNameExA returns the length of the
                        ' path, and Left cuts the Space padding to that length before the
                        ' substring test.
                        If RetSize Then
                            ModuleName = Space(MAX_PATH)
                            Dim nSize As Integer = MAX_PATH
                            RetSize = GetModuleFileNameExA(hModule, ModuleIDs(1), ModuleName, nSize)
                            If InStr(1, UCase(Left(ModuleName, RetSize)), UCase(Process)) > 0 Then

                                IsRunning_old = True
                            End If
                        End If
                    End If
                    RetSize = CloseHandle(hModule)
                Next i

        End Select
200:
    End Function

    ''' <summary>
    ''' Spins without sleeping or calling DoEvents. It returns only once klib.IsRunning reports
    ''' Process absent.
    ''' </summary>
    Private Sub Wait(ByRef Process As String)
        Do
        Loop While klib.IsRunning(Process)
    End Sub

    ''' <summary>
    ''' Stops the listed agent programs one after another through TerminateApp. Each match can take
    ''' up to five 3-second rounds, so a program that refuses to close delays the next one by about
    ''' 15 s. The return codes are ignored.
    ''' </summary>
    Public Sub StopAgent()
        TerminateApp("Sysinfo.exe")
        TerminateApp("LogOnOffMonitor.exe")
        TerminateApp("SYTAREXPmon.exe")
        TerminateApp("PowerOnOff.exe")
        TerminateApp("SIA.exe")
        TerminateApp("SYTAREXWatchDog.exe")
        TerminateApp("sytarexPwSvr.exe")
        TerminateApp("SYTAREXPkSys.exe")
        TerminateApp("SYTAREXPkUSA.exe")
        TerminateApp("AlnoNo.exe")
        TerminateApp("RentaVia.exe")
        TerminateApp("ViSeZero.exe")
    End Sub

    ''' <summary>
    ''' Polls every 20 ms, calling DoEvents so the UI stays responsive, until Process appears or
    ''' TimeOut seconds have passed. Returns 1 if Process is still not running at the end, otherwise
    ''' 0. DateDiff(Now, st) is negative because st is earlier, hence Math.Abs.
    ''' </summary>
    Public Function WaitWithStartUp(ByRef Process As String, ByRef TimeOut As Short) As Integer
        Dim st As Date
        Dim cnt As Integer

        st = Now()

        Do
            cnt = Math.Abs(DateDiff(DateInterval.Second, Now(), st))
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        Loop Until (klib.IsRunning(Process)) Or cnt >= TimeOut

        If klib.IsRunning(Process) = False Then
            WaitWithStartUp = 1
        Else
            WaitWithStartUp = 0
        End If
    End Function

    ''' <summary>
    ''' The mirror of WaitWithStartUp: it keeps polling while Process runs and fewer than TimeOut
    ''' seconds have passed. Returns 1 if the process is still running when it gives up, otherwise
    ''' 0. The loop body runs at least once, about 20 ms.
    ''' </summary>
    Public Function WaitWithTimeOut(ByRef Process As String, ByRef TimeOut As Short) As Integer
        Dim st As Date
        Dim cnt As Integer

        st = Now()

        Do
            cnt = Math.Abs(DateDiff(DateInterval.Second, Now(), st))
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        Loop While (klib.IsRunning(Process)) And cnt < TimeOut

        If klib.IsRunning(Process) Then
            WaitWithTimeOut = 1
        Else
            WaitWithTimeOut = 0
        End If
    End Function

    ''' <summary>
    ''' Writes SetPer.bat into the program folder and starts it hidden. The batch opens the Log and
    ''' Data folders to Everyone. Nothing is done when getVersion_Ex returns 2 and reports 4.
    ''' </summary>
    Public Sub SetPermission()
        Dim i As Object, StrBAT As String
        Dim sw As System.IO.StreamWriter
        Dim RetVersion As Integer

        StrBAT = """" + klib.GetAppPath() + "\SetACL.exe"" -on """ + klib.GetAppPath() + """ -ot file -actn ace -ace ""n:Everyone;p:full""  -actn clear -clr ""dacl,sacl"" -actn rstchldrn -rst ""dacl,sacl"" "
        If klib.getVersion_Ex(RetVersion) = 2 And RetVersion = 4 Then
            Exit Sub
        End If
        Try
            i = klib.GetAppPath() + "\SetPer.bat"
            ' Xor clears each attribute bit only because the If has just confirmed the bit is set;
            ' on a clear bit Xor would set it. Clearing ReadOnly lets the StreamWriter below
            ' overwrite the file.
            If System.IO.File.Exists(i) Then
                ' ReadOnly属性がセットされている場合は解除
                If (System.IO.File.GetAttributes(i) And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                    ' 読み取り専用属性を解除
                    System.IO.File.SetAttributes(i, System.IO.File.GetAttributes(i) Xor System.IO.FileAttributes.ReadOnly)
                End If
                ' 非表示属性がセットされている場合は解除
                If (System.IO.File.GetAttributes(i) And System.IO.FileAttributes.Hidden) = System.IO.FileAttributes.Hidden Then
                    ' 非表示属性を解除
                    System.IO.File.SetAttributes(i, System.IO.File.GetAttributes(i) Xor System.IO.FileAttributes.Hidden)
                End If
            End If
            ' Append=False overwrites any earlier batch. Code page 932 (Shift_JIS) encodes the
            ' Japanese echo text.
            sw = New System.IO.StreamWriter(klib.GetAppPath() + "\SetPer.bat", False, System.Text.Encoding.GetEncoding(932))
            StrBAT = "@echo 設定中..." & vbCrLf
            StrBAT = StrBAT & "@echo off" & vbCrLf
            ' Only the Log and Data folders are opened to every user: the program folder holds the
            ' service's and the start-up programs' executables.
            StrBAT = StrBAT & "cacls """ + klib.GetAppPath() + "\Log"" " & "/E /T /C /P Everyone:F 2>nul 1>nul" & vbCrLf
            ' Same cacls flags as the Log line. /E edits the ACL instead of replacing it, /T
            ' recurses, /C continues past errors and /P sets Everyone to Full. All output goes to
            ' nul.
            StrBAT = StrBAT & "cacls """ + klib.GetAppPath() + "\Data"" " & "/E /T /C /P Everyone:F 2>nul 1>nul" & vbCrLf
            ' The last batch step creates SetPer.log, so the log file is present only if the batch
            ' reached its end.
            StrBAT = StrBAT & "echo SetPer.bat exec > """ + klib.GetAppPath() + "\SetPer.log""" & vbCrLf
            sw.Write(StrBAT & vbCrLf)
            sw.Close()
            ' HideRun.exe is used when present, and both launch paths leave Shell's Wait at False.
            ' SetPermission therefore returns before cacls has run.
            i = klib.GetAppPath() + "\HideRun.exe"
            If System.IO.File.Exists(i) Then
                Shell("""" + klib.GetAppPath() + "\HideRun.exe"" """ + klib.GetAppPath() + "\SetPer.bat""", AppWinStyle.Hide, False)
            Else
                Shell("""" + klib.GetAppPath() + "\SetPer.bat""", AppWinStyle.Hide)
            End If

        Catch ex As Exception
            ' Any failure in the attribute changes, the writer or Shell ends up here. If the
            ' failure came after the batch text was built, StrBAT shows that batch text.
            MsgBox("実行エラー " & StrBAT)
        End Try

    End Sub

    ''' <summary>
    ''' Matches ModPath's upper-cased file name, without its path, against each ProInfo entry's
    ''' main-module file name; entries whose FileName is "" never match. For a match it fetches all
    ''' processes with that entry's ProcessName, asks them to close (Kill on the third round) and
    ''' sleeps 3 s per round. It stops when none remain (ret 0) or after five rounds (ret 1). The
    ''' value returned is the one from the last matching entry.
    ''' </summary>
    Private Function TerminateApp(ByVal ModPath As String) As Integer
        Dim ret As Integer, i As Integer, j As Integer, k As Integer, file1, file2 As String
        Dim cnt As Integer
        Dim RetFlag As Integer
        Dim List As System.Diagnostics.Process()

        Call EnumProcess()
        ret = 0
        For j = 0 To UBound(ProInfo)

            'パスを抜いて比較する
            file1 = System.IO.Path.GetFileName(StrConv(ModPath, VbStrConv.Uppercase))
            file2 = System.IO.Path.GetFileName(StrConv(ProInfo(j).FileName, VbStrConv.Uppercase))
            If (file1 = file2) Then
                RetFlag = 0
                cnt = 5 '強制停止用カウンタ
                Do While RetFlag = 0
                    List = System.Diagnostics.Process.GetProcessesByName(ProInfo(j).ProcessName)
                    Try
                        ' An empty array gives UBound -1, and the branch below then ends the loop
                        ' with ret 0. The Catch produces the same outcome if List cannot be read.
                        k = UBound(List)
                    Catch ex As Exception
                        k = -1
                        RetFlag = 1      '該当する名前のプロセスは無い
                        ret = 0
                    End Try
                    If k = -1 Then
                        ret = 0
                        RetFlag = -1
                    Else
                        For i = 0 To k
                            ' cnt counts down 5,4,3,2,1. Trace: a window that ignores two
                            ' CloseMainWindow requests is killed when cnt is 3. After the 3 s
                            ' sleep the next lookup finds nothing, and TerminateApp returns 0 for
                            ' that entry.
                            If cnt = 3 Then
                                List(i).Kill()
                            Else
                                List(i).CloseMainWindow()
                            End If
                        Next
                        System.Threading.Thread.Sleep(3 * 1000)
                    End If
                    ' When cnt reaches 0, the fifth round ended with processes still present, so
                    ' ret becomes 1 and the loop stops.
                    cnt -= 1
                    If cnt = 0 Then
                        ret = 1
                        RetFlag = -1
                    End If
                Loop
            End If
        Next
        TerminateApp = ret
    End Function

    ''' <summary>
    ''' One row per process captured by EnumProcess. Fields that could not be read stay 0 or "".
    ''' </summary>
    Public Structure typProcessInfo
        Dim id As Integer
        Dim ProcessName As String
        Dim ModuleName As String
        Dim FileName As String
    End Structure
    ''' <summary>
    ''' EnumProcess writes this array and TerminateApp reads it. It always holds at least the blank
    ''' row 0, so a loop to UBound(ProInfo) is safe even when no process was listed.
    ''' </summary>
    Private ProInfo() As typProcessInfo

    ''' <summary>
    ''' Returns the index of the last process row, or -1 when the list is empty or unreadable. Each
    ''' property is read inside its own Try, because MainModule throws for processes the caller may
    ''' not open. A failure on one field blanks only that field, not the whole row.
    ''' </summary>
    Public Function EnumProcess() As Integer
        Dim i, j As Integer, ProcList As System.Diagnostics.Process(), tmp As String

        'プロセス一覧
        ProcList = System.Diagnostics.Process.GetProcesses()

        ' Resets to one blank row first, so a failure below still leaves a usable, non-Nothing
        ' array.
        ReDim ProInfo(0)
        ProInfo(0).FileName = ""
        ProInfo(0).id = 0
        ProInfo(0).ModuleName = ""

        Try
            j = UBound(ProcList)
        Catch ex As Exception
            j = -1
        End Try

        tmp = ""

        For i = 0 To j
            ' Grows the array to i+1 rows and keeps the earlier rows. Each row's fields are then
            ' filled independently.
            ReDim Preserve ProInfo(i)
            'プロセスID
            Try
                ProInfo(i).id = ProcList(i).Id
            Catch ex As Exception
                ProInfo(i).id = 0
            End Try

            'プロセス名
            Try
                tmp = ProcList(i).ProcessName
            Catch ex As Exception
                tmp = ""
            End Try
            ProInfo(i).ProcessName = tmp

            Try
                tmp = ProcList(i).MainModule.ModuleName
            Catch ex As Exception
                tmp = ""
            End Try
            ProInfo(i).ModuleName = tmp
            Try
                tmp = ProcList(i).MainModule.FileName
            Catch ex As Exception
                tmp = ""
            End Try
            ProInfo(i).FileName = tmp
        Next

        EnumProcess = j
    End Function

    ''' <summary>
    ''' Option flags decoded from PkOpt.Cfg by ReadConfFile. InitStatus sets the defaults before
    ''' each read.
    ''' </summary>
    Private OPFMail, OPFFTA, OPFFTAold As Integer 'On/Off 1=on 0=off
    Private ASETIcon, ASETPCInfo As Integer
    Private Const ServiceName As String = "SYTAREXPowerMonitor"
    ''' <summary>
    ''' Passed to LogManagement.WriteLog. Most other calls in this module pass the literal 1, which
    ''' is the same value.
    ''' </summary>
    Private Const LogNum As Integer = 1

    Private IPSET_IPAGENT, IPSET_IPFTA As String 'パソコン警備隊サーバIPアドレス
    Private QISET_QINSTON As String 'パソコン警備隊
    Private QISET_INSTPATH As String 'パソコン警備隊インストールPATH
    Private ETR_MAKE_SC As Integer 'ショートカット生成
    Private OEM_MODE As String 'OEMモード
    ''' <summary>
    ''' Set by the caller. In this module, 3 and 4 skip registering or removing the service, 4 also
    ''' skips starting it, 2 removes an extra shortcut group, and 1 is the only value that installs
    ''' a mail driver in SetReg2.
    ''' </summary>
    Public PgDousaMode As Integer
    Private MAILLOG_FORCEINST As Integer 'メールログ強制インストール
    Private OPFCloud As Integer     'クラウドOPT
    ''' <summary>
    ''' A non-zero value makes SetReg2 and CleanReg2 skip the whole mail-driver install or removal.
    ''' </summary>
    Public OPCloudUpdate As Integer     'クラウドOPT
    Private OFFLINE_MODE As Integer 'オフラインモード
    Public TMS_STOP_MODE As Integer 'TMS(UsePolicyの)停止モード
    Public RebootIPL_UpdateMode As Integer 'アップデートモード
    Public Disp_Lang As Integer 'Form1の表示言語 1=日本語 それ以外=英語

    ''' <summary>
    ''' Restores the defaults that ReadConfFile then overrides. Callers run it before each
    ''' ReadConfFile, so a missing config file yields defaults rather than values from an earlier
    ''' read. OPFCloud, PgDousaMode and OPCloudUpdate are not reset here.
    ''' </summary>
    Public Function InitStatus() As Object
        OPFMail = 0
        OPFFTA = 0
        OPFFTAold = 0
        ASETIcon = 1
        ASETPCInfo = 1
        IPSET_IPAGENT = "127.0.0.1"
        IPSET_IPFTA = "127.0.0.1"
        QISET_QINSTON = CStr(0)
        QISET_INSTPATH = "C:\Program Files\SYTAREXAgent2"
        ETR_MAKE_SC = 1
        OEM_MODE = "0"
        MAILLOG_FORCEINST = 0
        OFFLINE_MODE = 0
        TMS_STOP_MODE = 0
        RebootIPL_UpdateMode = 0
        Disp_Lang = 1
    End Function

    ''' <summary>
    ''' TPath must not be empty: Mid with a start of 0 raises. A trailing backslash is added only
    ''' when it is missing.
    ''' </summary>
    Public Function ReadConfFile(ByVal TPath As String) As Object
        Dim OptStr As String

        If Mid(TPath, TPath.Length, 1) <> "\" Then
            TPath = TPath + "\"
        End If
        'オプション設定ファイル
        If CryJob.ReadPkOptionCrp(TPath + "PkOpt.Cfg", OptStr) = 0 Then
            OPFMail = If(Mid(OptStr, 1, 1) = "X", 0, 1)
            OPFFTA = If(Mid(OptStr, 2, 1) = "n", 0, 1)
            OPFFTAold = If(Mid(OptStr, 3, 1) = "f", 0, 1)
            ' Character 5 is turned into a number as its code minus the code of '0'. For example,
            ' '9' (57) gives 57 − 48 = 9 and OEM_MODE "9". If OptStr is shorter than five
            ' characters, Mid returns "" and Asc raises.
            OEM_MODE = Trim(CStr(Asc(Mid(OptStr, 5, 1)) - 48))
            OPFCloud = If(Mid(OptStr, 8, 1) = "Q", 0, 1)
        End If
        ' Both plain files go through the same key parser. A key present in both files takes the
        ' value from PkIPAddr.cfg, which is read last.
        ReadUniConfigFile(TPath + "PkAgent.cfg")
        ReadUniConfigFile(TPath + "PkIPAddr.cfg")
    End Function

    ''' <summary>
    ''' Returns -1 when the file is missing or cannot be opened, otherwise 0. Keys are matched after
    ''' upper-casing, so any letter case works, and unknown keys are ignored. The numeric keys must
    ''' hold integer text, because CInt raises on anything else.
    ''' </summary>
    Public Function ReadUniConfigFile(ByVal FileName As String) As Integer
        Dim LineStr As String

        If System.IO.File.Exists(FileName) = False Then
            ReadUniConfigFile = -1
        Else
            Dim FileNo As Integer = FreeFile()
            Dim Cmd, Param As String
            Try
                FileOpen(FileNo, FileName, OpenMode.Input)
            Catch ex As Exception
                ReadUniConfigFile = -1
                Exit Function
            End Try
            Do While Not EOF(FileNo)
                Cmd = ""
                Param = ""
                If Not EOF(FileNo) Then
                    ' Input reads one field, which ends at a comma or the end of the line. A
                    ' "KEY=value" line therefore reaches SplitCmdParam whole, while "KEY,value"
                    ' arrives as two separate reads.
                    Input(FileNo, LineStr)
                    SplitCmdParam(LineStr, Cmd, Param)
                End If
                Select Case StrConv(Cmd, VbStrConv.Uppercase)
                    Case "GUIVIEWMODE"
                        ASETIcon = CInt(Param)
                    Case "VIEWPCINFO"
                        ASETPCInfo = CInt(Param)
                    Case "QINSTALLPATH"
                        QISET_INSTPATH = Param
                    Case "AGENTIPADDR"
                        IPSET_IPAGENT = Param
                    Case "FTAIPADDR"
                        IPSET_IPFTA = Param
                    Case "MAKESHORTCUT"
                        ETR_MAKE_SC = CInt(Param)
                    Case "MAILLOG_FORCEINST"
                        MAILLOG_FORCEINST = CInt(Param)
                    Case "OFFLINEMODE"
                        OFFLINE_MODE = CInt(Param)
                    Case "TMS_STOP_MODE"
                        TMS_STOP_MODE = CInt(Param)
                    Case "REBOOTIPL_UPDATEMODE"
                        RebootIPL_UpdateMode = CInt(Param)
                    Case "DISP_LANG"
                        Disp_Lang = CInt(Param)
                    Case Else
                        If Cmd <> "" Then
                        End If
                End Select
            Loop
            FileClose(FileNo)
            ReadUniConfigFile = 0
        End If
    End Function

    ''' <summary>
    ''' Everything before the first '=' or ',' becomes Cmd and everything after it becomes Param.
    ''' Later separators are dropped, not kept, and both parts are trimmed. Examples: "MAKESHORTCUT
    ''' = 1" gives "MAKESHORTCUT" and "1"; "A=b,c" gives "A" and "bc"; a line with no separator
    ''' gives Param "".
    ''' </summary>
    Public Function SplitCmdParam(ByVal CmdLine As String, ByRef Cmd As String, ByRef Param As String) As Object
        Dim i As Integer
        Dim ch As String
        Dim ParamFlag As Integer = 0

        Cmd = ""
        Param = ""
        For i = 1 To CmdLine.Length
            ch = Mid(CmdLine, i, 1)
            If ch = "=" Or ch = "," Then
                ParamFlag = 1
            ElseIf ParamFlag = 0 Then
                Cmd = Cmd + ch
            Else
                Param = Param + ch
            End If
        Next
        Cmd = Trim(Cmd)
        Param = Trim(Param)
    End Function

    ''' <summary>
    ''' Creates or overwrites data\LSPINSTALLSTOP.DAT with a single line. Returns True on success
    ''' and False on any error, such as a missing data folder.
    ''' </summary>
    Public Function WriteLSPINSTSTOPDAT() As Boolean
        Dim FileNo As Integer

        On Error GoTo ErrorExit
        FileNo = FreeFile()
        FileOpen(FileNo, klib.GetAppPath() & "\data\LSPINSTALLSTOP.DAT", OpenMode.Output)
        PrintLine(FileNo, "LSPInstall ")
        FileClose(FileNo)
        WriteLSPINSTSTOPDAT = True
        Exit Function
ErrorExit:
        WriteLSPINSTSTOPDAT = False
    End Function

    ''' <summary>
    ''' Converts OEM_MODE to a number. A blank or non-numeric value gives 0.
    ''' </summary>
    Function GetOEM_Number() As Integer
        Dim Mode As Integer

        GetOEM_Number = 0
        Try
            If Trim(OEM_MODE) <> "" Then
                Mode = CInt(OEM_MODE)
            End If
        Catch ex As Exception
            Mode = 0
        End Try
        GetOEM_Number = Mode
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the display name for the current OEM number, used as the shortcut folder and group
    ''' name. mode changes the result only for number 0, where 0 gives the half-width katakana
    ''' spelling and 1 the full-width one. Numbers 3, 4, 5 and any unknown number give the default
    ''' name.
    ''' </summary>
    Function GetOEMString(ByVal mode As Integer) As String
        Dim OEMNo As Integer

        'mode = 0 短い文字　1 長い文字
        GetOEMString = "パソコン警備隊"
        Try
            If Trim(OEM_MODE) <> "" Then
                OEMNo = CInt(OEM_MODE)
            End If
        Catch ex As Exception
            OEMNo = 0
        End Try
        Select Case OEMNo
            Case 0
                If mode = 0 Then
                    GetOEMString = "ﾊﾟｿｺﾝ警備隊"
                Else
                    GetOEMString = "パソコン警備隊"
                End If
            Case 1
                GetOEMString = "SOXBOX"
            Case 2
                GetOEMString = "BEAM-Sec"
            Case 6
                GetOEMString = "itｲﾝﾌﾗﾋﾞｭｰｱ"
            Case 7
                GetOEMString = "SOXBOX NX"
            Case 8
                GetOEMString = "SOXBOX NX-Plus"
            Case 9
                GetOEMString = "PCパトロールBOX"
            Case 10     'パソコン警備隊とは別でエージェントを作成する場合
                GetOEMString = "エージェント"
            Case 3
                GetOEMString = "パソコン警備隊"
                Exit Function
            Case Else
                GetOEMString = "パソコン警備隊"
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Runs MakeSC.exe to create "&lt;OEM folder&gt;\&lt;ModName&gt;.lnk" pointing at ModPath, with
    ''' working folder, comment and optional /p arguments. Shell with Wait=True and a 10 000 ms
    ''' timeout returns 0 once the program has exited and its process ID if it is still running. If
    ''' MakeSC.exe cannot be started, the Catch leaves the result 0.
    ''' </summary>
    Public Function SetShortCut(ByVal ModName As String, ByVal ModPath As String, ByVal WorkPath As String, ByVal Param As String, ByVal Comment As String) As Integer
        Dim LogName, OEMName, str1, str2 As String
        Dim ret As Integer

        OEMName = GetOEMString(1)
        LogName = klib.GetAppPath_init() + "\MakeSC.exe"

        str1 = "/nv /sall """ + OEMName + "\" + ModName + ".lnk"" "
        str1 = str1 + "/x """ + ModPath + """ "
        str1 = str1 + "/w """ + WorkPath + """ "
        str1 = str1 + "/c """ + Comment + """ "
        If Param <> "" Then
            str1 = str1 + "/p """ + Param + """"
        End If
        str2 = """" + LogName + """ " + str1
        SetShortCut = 0
        Try
            ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
            SetShortCut = ret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Deletes "&lt;ModName&gt;.lnk" from the folder under both spellings of the OEM name (mode 0,
    ''' then mode 1), then from the folders of related OEM names below. Each Shell call waits up to
    ''' 10 s, and the value returned is that of the last call that ran.
    ''' </summary>
    Public Function DelShortCut(ByVal ModName As String) As Integer
        Dim LogName, OEMName, str1, str2 As String
        Dim ret As Integer

        OEMName = GetOEMString(0)
        LogName = klib.GetAppPath_init() + "\MakeSC.exe"

        str1 = "/nv /sall """ + OEMName + "\" + ModName + ".lnk"" "
        str1 = str1 + "/kill "
        str2 = """" + LogName + """ " + str1
        DelShortCut = 0
        Try
            ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
            DelShortCut = ret
        Catch ex As Exception

        End Try
        ' From here on OEMName holds the mode-1 spelling. It equals the mode-0 spelling for every
        ' OEM number except 0, and it drives the comparisons below.
        OEMName = GetOEMString(1)
        LogName = klib.GetAppPath_init() + "\MakeSC.exe"

        str1 = "/nv /sall """ + OEMName + "\" + ModName + ".lnk"" "
        str1 = str1 + "/kill "
        str2 = """" + LogName + """ " + str1
        Try
            ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
            DelShortCut = ret
        Catch ex As Exception

        End Try

        ' Each newer OEM also clears the older folders: number 9 clears those of 8, 7 and 1;
        ' number 8 clears 7 and 1; number 7 clears 1; number 10 clears the default-name folder.
        If OEMName = "PCパトロールBOX" Then
            str1 = "/nv /sall ""SOXBOX NX-Plus" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
            str1 = "/nv /sall ""SOXBOX NX" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
            '20170911　SOXBOX使用者アイコン削除を追加
            str1 = "/nv /sall ""SOXBOX" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
        End If
        If OEMName = "SOXBOX NX-Plus" Then
            str1 = "/nv /sall ""SOXBOX NX" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
            '20170911　SOXBOX使用者アイコン削除を追加
            str1 = "/nv /sall ""SOXBOX" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
        End If
        If OEMName = "SOXBOX NX" Then
            '20170911　SOXBOX使用者アイコン削除を追加
            str1 = "/nv /sall ""SOXBOX" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
        End If

        '20200717 0.4版
        If OEMName = "エージェント" Then
            'パソ警
            str1 = "/nv /sall ""パソコン警備隊" + "\" + ModName + ".lnk"" "
            str1 = str1 + "/kill "
            str2 = """" + LogName + """ " + str1
            Try
                ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
                DelShortCut = ret
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' /killg removes the whole group folder named ModName. MakeShortCutGroup below uses /makeg to
    ''' create it. Both wait up to 10 s and return 0 when the tool finished or could not be started.
    ''' </summary>
    Public Function DelShortCutGroup(ByVal ModName As String) As Integer
        Dim LogName, str1, str2 As String
        Dim ret As Integer

        LogName = klib.GetAppPath_init() + "\MakeSC.exe"

        str1 = "/nv /sall """ + ModName + """ "
        str1 = str1 + "/killg "
        str2 = """" + LogName + """ " + str1
        DelShortCutGroup = 0
        Try
            ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
            DelShortCutGroup = ret
        Catch ex As Exception

        End Try
    End Function
    Public Function MakeShortCutGroup(ByVal ModName As String) As Integer
        Dim LogName, str1, str2 As String
        Dim ret As Integer

        LogName = klib.GetAppPath_init() + "\MakeSC.exe"

        str1 = "/nv /sall """ + ModName + """ "
        str1 = str1 + "/makeg "
        str2 = """" + LogName + """ " + str1
        MakeShortCutGroup = 0
        Try
            ret = Shell(str2, AppWinStyle.MinimizedFocus, True, 10000)
            MakeShortCutGroup = ret
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reloads the settings, then runs Unregstartup.exe when it exists and waits up to 300 000 ms
    ''' (5 min). A non-zero Shell result means the tool was still running at the timeout, and the
    ''' function returns 6 without calling CleanReg_Main. Otherwise it returns CleanReg_Main's code.
    ''' </summary>
    Public Function CleanReg(ByVal WdVer As Integer) As Integer
        Dim ret As Integer
        Dim sCmd As String
        Dim iRet As Integer

        Call LogManagement.WriteLog(LogNum, "設定消去を行います モード=" & CStr(PgDousaMode))
        Call InitStatus()
        Call ReadConfFile(klib.GetAppPath())

        sCmd = klib.GetAppPath() + "\Unregstartup.exe"
        If System.IO.File.Exists(sCmd) = False Then
            ret = CleanReg_Main(WdVer)
        Else
            iRet = Shell("""" + sCmd + """", 6, True, 300000)
            If iRet <> 0 Then
                ret = 6
            Else
                ret = CleanReg_Main(WdVer)
            End If
        End If

        CleanReg = ret
    End Function
    ''' <summary>
    ''' Reloads the settings itself so it can also be called directly. Returns 0 when done, 1 when
    ''' not administrator (non-1 version route), 3 when InstallUtil /U had not exited within 60 s,
    ''' and 9 when the service's DisplayName is still present afterwards.
    ''' </summary>
    Public Function CleanReg_Main(ByVal WDVer As Integer) As Integer
        Dim ret As Integer
        Dim RetStr2 As String
        Dim StrDummy As String
        Dim OEMName As String

        Call LogManagement.WriteLog(LogNum, "設定消去を行います モード=" & CStr(PgDousaMode))

        Call InitStatus()
        Call ReadConfFile(klib.GetAppPath())


        ' Shortcuts are removed once for each spelling of the OEM name. The mode-0 group is always
        ' deleted, while the mode-1 group is deleted only under the conditions below.
        OEMName = GetOEMString(0)
        ret = 0
        ret = DelShortCut("IPアドレスの変更")
        ret = DelShortCut("ログ手動送信")
        ret = DelShortCut("ログ手動送信と設定取得")
        ret = DelShortCut("ライセンスの管理")
        ret = DelShortCut("エージェントのアップデート")
        ret = DelShortCut("オフラインログ出力")
        ret = DelShortCut("オフラインポリシー適用")
        ret = DelShortCut("Dummy")

        DelShortCutGroup(OEMName)

        OEMName = GetOEMString(1)
        ret = 0
        ret = DelShortCut("IPアドレスの変更")
        ret = DelShortCut("ログ手動送信")
        ret = DelShortCut("ログ手動送信と設定取得")
        ret = DelShortCut("ライセンスの管理")
        ret = DelShortCut("エージェントのアップデート")
        ret = DelShortCut("オフラインログ出力")
        ret = DelShortCut("オフラインポリシー適用")
        ret = DelShortCut("Dummy")

        If ETR_MAKE_SC = 0 Then
            DelShortCutGroup(OEMName)
        End If

        ' Mode 2 also removes the group of OEM number 6's name as well as the current group.
        If PgDousaMode = 2 Then
            DelShortCutGroup("itｲﾝﾌﾗﾋﾞｭｰｱ")
            DelShortCutGroup(OEMName)
        End If
        Call LogManagement.WriteLog(1, "OEM文字列チェック=" & OEMName)
        ' Same order of older names as in DelShortCut, applied to whole groups: 9 removes 8, 7, 1
        ' and itself; 8 removes 7, 1 and itself; 7 removes 1 and itself.
        If OEMName = "PCパトロールBOX" Then
            Call LogManagement.WriteLog(1, "PCパトロールBOXグループ削除 実行")
            DelShortCutGroup("SOXBOX NX-Plus")
            DelShortCutGroup("SOXBOX NX")
            DelShortCutGroup("SOXBOX")
            DelShortCutGroup(OEMName)
        End If
        If OEMName = "SOXBOX NX-Plus" Then
            Call LogManagement.WriteLog(1, "SOXBOX NX-Plusグループ削除 実行")
            DelShortCutGroup("SOXBOX NX")
            DelShortCutGroup("SOXBOX")
            DelShortCutGroup(OEMName)
        End If

        If OEMName = "SOXBOX NX" Then
            DelShortCutGroup("SOXBOX")
            DelShortCutGroup(OEMName)
        End If

        If OEMName = "SOXBOX" Then
            Call LogManagement.WriteLog(1, "SOXBOXグループ削除 実行")
            DelShortCutGroup(OEMName)
        End If
        If OEMName = "エージェント" Then
            DelShortCutGroup("パソコン警備隊")
            DelShortCutGroup(OEMName)
        End If

        ' Version-1 route: the Run and RunServices values are removed from HKLM, and the Run
        ' values from the current user's hive as well.
        If klib.getVersion() = 1 Then
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices", "ICCPKS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS2")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.CurrentUser, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.CurrentUser, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS")
        Else
            ' Returns 1 before any registry or service change when the user is not an
            ' administrator.
            If AdminCheck.IsAdministrator() = False Then
                ret = 1
                CleanReg_Main = ret
                Exit Function
            End If
            ' Modes 3 and 4 keep the service registered and only remove the Run values and
            ' drivers.
            If PgDousaMode <> 3 And PgDousaMode <> 4 Then

                RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\ICCPAService", "DisplayName", RetStr2)
                If RetStr2 <> "" Then
                    Call LogManagement.WriteLog(1, "ICCPNukkros.exeを実行(64)")
                    ' ICCPNukkros.exe runs first and is waited on for up to 60 s; its result is
                    ' not checked. ServiceController.Stop only requests the stop, and an error
                    ' such as the service already being stopped is logged and ignored.
                    Shell("""" + klib.GetAppPath() + "\ICCPNukkros.exe""", AppWinStyle.MinimizedNoFocus, True, 60 * 1000)
                    Call LogManagement.WriteLog(1, "ICCPNukkros.exeの実行終了")

                    Dim SC As New System.ServiceProcess.ServiceController("ICCPAService")
                    Try
                        SC.Stop()
                        Call LogManagement.WriteLog(1, "ICCPAServiceを停止")
                    Catch ex As Exception
                        Call LogManagement.WriteLog(1, "ICCPAService停止失敗")
                        '停止失敗
                    End Try
                    SC.Close()


                    ' A non-zero Shell result means InstallUtil /U was still running after 60 s.
                    ' The function then returns 3 and leaves the Run values and drivers in place.
                    If Shell("""" + klib.GetAppPath() + "\InstallUtil.exe""" + " /U " + """" + klib.GetAppPath() + "\ICCPAService.exe" + """", AppWinStyle.MinimizedNoFocus, True, 60000) <> 0 Then
                        ret = 3
                        CleanReg_Main = ret
                        Exit Function
                    End If
                    ' Waits 1 s and reads the service key again. If a DisplayName is still there,
                    ' it returns 9 before removing the Run values.
                    System.Threading.Thread.Sleep(1000)
                    RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\ICCPAService", "DisplayName", RetStr2)
                    If RetStr2 <> "" Then
                        ret = 9
                        CleanReg_Main = ret
                        Exit Function
                    End If
                    Call LogManagement.WriteLog(1, "ICCPAService起動設定削除終了")
                End If
            Else
                Call LogManagement.WriteLog(1, "オートアップデートモードなので、サービスの削除を行いません")
            End If

            ' Removes the Run values written by frmSetup_Load and SetReg_Main, including
            ' ICCLSYSUSA. CleanReg2 is called only in this non-1 route.
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS2")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS")
            RegistryWrap.DeleteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCLSYSUSA")
            CleanReg2()

        End If
        ' Moves the licence file to SystemRoot, where SetReg and SetReg_Main pick it up again.
        ' Rename errors, such as a missing source or an existing target, are ignored.
        Try
            StrDummy = System.Environment.GetEnvironmentVariable("SystemRoot")
            Rename(klib.GetAppPath() + "\Data\Licences.dat", StrDummy + "\Licences.dat")
        Catch ex As Exception

        End Try

        CleanReg_Main = ret
    End Function

    ''' <summary>
    ''' Removes the GblBrg driver keys, child keys before the parent, and its .sys file, then the
    ''' mail driver. Returns 1 only when File.Delete on the .sys file raised; a file that does not
    ''' exist does not raise there.
    ''' </summary>
    Public Function CleanReg2() As Integer
        Dim sKEy As String
        CleanReg2 = 0
        'ドライバ関連消去
        RegistryWrap.DeleteRegistrySubKey(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\GblBrg\Enum")
        RegistryWrap.DeleteRegistrySubKey(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\GblBrg\Param")
        RegistryWrap.DeleteRegistrySubKey(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\GblBrg")
        sKEy = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\Drivers\GblBrg.Sys"

        Try
            System.IO.File.Delete(sKEy)
        Catch ex As Exception
            CleanReg2 = 1
        End Try

        Dim MailOn As Integer
        Dim StrDummy As String

        ' In modes 3 and 4 the mail driver is removed only when OPFMail is 0; every other mode
        ' always removes it. Example: mode 3 with 'X' as the first PkOpt character gives OPFMail 0
        ' and so MailOn 1.
        MailOn = 0
        If PgDousaMode = 3 Or PgDousaMode = 4 Then
            If OPFMail = 0 Then
                MailOn = 1
            Else
                MailOn = 0
            End If
        Else
            MailOn = 1
        End If

        If OPCloudUpdate = 0 Then
            If MailOn = 1 Then
                ' klib.isVista picks which installer and driver file are used. On the non-isVista
                ' path, pcapcon.exe is first force-killed through taskkill, with up to 5 s
                ' allowed.
                If klib.isVista Then
                    StrDummy = klib.GetAppPath() + "\NETPCR3.exe"
                Else
                    StrDummy = klib.GetAppPath() + "\Win10PcapInstaller.exe"
                    Call LogManagement.WriteLog(1, "Pcapcon停止処理開始")
                    Shell("cmd /S /C taskkill /im pcapcon.exe /f", AppWinStyle.MinimizedNoFocus, True, 5000)
                    Call LogManagement.WriteLog(1, "Pcapcon停止処理終了")
                End If
                ' The uninstaller runs only if it exists and gets 5 s. The driver file is then
                ' deleted by path, and a deletion error is logged with its target.
                If System.IO.File.Exists(StrDummy) Then
                    Shell("""" + StrDummy + """ /uninstall", AppWinStyle.MinimizedNoFocus, True, 5000)
                End If
                StrDummy = System.Environment.GetEnvironmentVariable("windir")
                If klib.isVista Then
                    StrDummy = StrDummy + "\System32\Drivers\NETPCR0.sys"
                Else
                    StrDummy = StrDummy + "\System32\Drivers\Win10Pcap.sys"
                End If
                Try
                    Call LogManagement.WriteLog(1, "MailLogドライバ処理 削除処理 Start")
                    System.IO.File.Delete(StrDummy)
                    Call LogManagement.WriteLog(1, "MailLogドライバ処理 削除処理 End")
                Catch ex As Exception
                    Call LogManagement.WriteLog(1, "MailLogドライバ処理 削除処理失敗　=" & ex.Message & ex.StackTrace & " Target=" & StrDummy)
                End Try
                Call LogManagement.WriteLog(1, "MailLogドライバ処理 削除成功")   '220506 1.0.0

                Call LogManagement.WriteLog(1, "メールオプションの設定を消去しました　モード = " & CStr(PgDousaMode))
            Else
                Call LogManagement.WriteLog(1, "メールオプションの設定を消去しませんでした モード=" & CStr(PgDousaMode))
            End If
        End If
    End Function

    ''' <summary>
    ''' Reloads the settings. Without RegStartup.exe, SetReg_Main does everything. With it, the tool
    ''' runs with up to 5 min to finish: a non-zero result gives 6, otherwise only the administrator
    ''' check (1), SetPermission, SetReg2 and the licence move back follow. Shortcuts, Run values
    ''' and the service are not set up in that path.
    ''' </summary>
    Public Function SetReg(ByVal WdVer As Integer) As Integer
        Dim ret As Integer
        Dim StrDummy As String
        Dim sCmd As String
        Dim PC_OSVer As Integer
        Dim iRet As Integer

        Call LogManagement.WriteLog(LogNum, "設定を行います モード=" & CStr(PgDousaMode))
        ret = 0
        Call InitStatus()
        Call ReadConfFile(klib.GetAppPath())

        sCmd = klib.GetAppPath() + "\RegStartup.exe"
        If System.IO.File.Exists(sCmd) = False Then
            ret = SetReg_Main(WdVer)
            SetReg = ret
        Else
            iRet = Shell("""" + sCmd + """", 6, True, 300000)
            If iRet <> 0 Then
                ret = 6
                SetReg = ret
            Else
                'Administrator権限を持つかのチェック
                If AdminCheck.IsAdministrator() = False Then
                    ret = 1
                    SetReg = ret
                    Exit Function
                End If
                SetPermission()
                klib.getVersion_Ex(PC_OSVer)
                ' SetReg2 runs here only when getVersion_Ex reports 5 or more.
                If PC_OSVer >= 5 Then
                    SetReg2()
                End If
                Try
                    StrDummy = System.Environment.GetEnvironmentVariable("SystemRoot")
                    Rename(StrDummy + "\Licences.dat", klib.GetAppPath() + "\Data\Licences.dat")
                Catch ex As Exception

                End Try
                SetReg = ret
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns 0, or 1 when not administrator (non-1 version route), or the non-zero code from
    ''' Execute_ICCPAService. On an early return the licence file is not moved back.
    ''' </summary>
    Public Function SetReg_Main(ByVal WdVer As Integer) As Integer
        Dim ret As Integer
        Dim StrDummy As String
        Dim OEMName As String

        Call InitStatus()
        Call ReadConfFile(klib.GetAppPath())

        ' The mode-1 spelling names the shortcut group created below.
        OEMName = GetOEMString(1)

        Call LogManagement.WriteLog(1, "OEM_MODE=" & OEM_MODE & " OEMName=[" & OEMName & "]")

        ret = 0
        ret = DelShortCut("Dummy")

        ' MAKESHORTCUT 0 removes the group instead of building it. Online (OFFLINE_MODE 0) builds
        ' the log entry and the update entry, with each program chosen by OPFCloud; offline builds
        ' the two offline tools; the licence entry is made in both. Trace: OFFLINE_MODE 0 with
        ' OPFCloud 1 gives cldbst.exe, Licences.exe and Autoupdateclu.exe.
        If ETR_MAKE_SC <> 0 Then '+++ver0.02 ショートカット作成
            ret = MakeShortCutGroup(OEMName)
            If OFFLINE_MODE <> 0 Then
                Call LogManagement.WriteLog(1, "オフラインモードのショートカットを生成します OffLineMode=" & OFFLINE_MODE)
            End If
            If OFFLINE_MODE = 0 Then
                If OPFCloud = 0 Then
                    ret = SetShortCut("ログ手動送信", klib.GetAppPath_init() + "\csc.exe", klib.GetAppPath_init(), "", "サーバにログを手動送信します")
                Else
                    ret = SetShortCut("ログ手動送信と設定取得", klib.GetAppPath_init() + "\cldbst.exe", klib.GetAppPath_init(), "", "サーバにログの送信と設定の取得をします")
                End If
            End If
            ret = SetShortCut("ライセンスの管理", klib.GetAppPath_init() + "\Licences.exe", klib.GetAppPath_init(), "", "基本情報を設定します")
            If OFFLINE_MODE = 0 Then
                If OPFCloud = 0 Then
                    ret = SetShortCut("エージェントのアップデート", klib.GetAppPath_init() + "\ManUpdate.exe", klib.GetAppPath_init(), "", "手動でエージェントをアップデートします")
                Else
                    ret = SetShortCut("エージェントのアップデート", klib.GetAppPath_init() + "\Autoupdateclu.exe", klib.GetAppPath_init(), "", "手動でエージェントをアップデートします")
                End If
            End If
            If OFFLINE_MODE <> 0 Then
                ret = SetShortCut("オフラインログ出力", klib.GetAppPath_init() + "\LogExport.exe", klib.GetAppPath_init(), "", "エージェントが収集した情報を代行送信可能な状態のファイルにします")
                ret = SetShortCut("オフラインポリシー適用", klib.GetAppPath_init() + "\PolicyUpd.exe", klib.GetAppPath_init(), "", "オフラインポリシーファイルからポリシー情報を適用します")
            End If

        Else
            ret = DelShortCutGroup(OEMName)
        End If

        ' Renames existing uninstall entries to the current OEM's title, independent of the
        ' shortcut setting.
        SOXBOX_DispNameChg()

        ' Version-1 route: the start-up values go to both HKLM and the current user's hive, and
        ' the program is started at once with Wait=False.
        If klib.getVersion() = 1 Then
            RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices", "ICCPKS", klib.GetAppPath() + "\sytarexPkSys.exe")
            RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS", klib.GetAppPath() + "\SYTAREXPkUSA.exe")
            RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.CurrentUser, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCWDS", klib.GetAppPath() + "\SYTAREXPkUSA.exe")
            RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.CurrentUser, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCPKS", klib.GetAppPath() + "\SYTAREXPkSYS.exe")
            Shell("""" + klib.GetAppPath() + "\sytarexPkSys.exe""", 6, False)
        Else
            'Administrator権限を持つかのチェック
            If AdminCheck.IsAdministrator() = False Then
                ret = 1
                SetReg_Main = ret
                Exit Function
            End If
            ' Order: folder rights, the quoted ICCLSYSUSA Run value, the mail driver, then service
            ' registration and start.
            SetPermission()
            RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "ICCLSYSUSA", """" + klib.GetAppPath() + "\lanchsysusa.exe" + """")
            SetReg2()
            ret = Execute_ICCPAService()
            If ret <> 0 Then
                SetReg_Main = ret
                Exit Function
            End If
        End If

        Try
            StrDummy = System.Environment.GetEnvironmentVariable("SystemRoot")
            Rename(StrDummy + "\Licences.dat", klib.GetAppPath() + "\Data\Licences.dat")
        Catch ex As Exception

        End Try

        SetReg_Main = ret
    End Function

    ''' <summary>
    ''' Registers ICCPAService with InstallUtil (not in auto-update or IPL mode) and starts it. Returns
    ''' WriteErrLogSR's codes: 0, 3 when InstallUtil fails, 4 when the service does not appear.
    ''' </summary>
    Public Function Execute_ICCPAService() As Integer
        Dim RetStr2 As String
        Dim z As Integer
        Dim ret As Integer = 0

        If PgDousaMode <> 3 And PgDousaMode <> 4 Then
            If Shell("""" + klib.GetAppPath() + "\InstallUtil.exe""" + " " + """" + klib.GetAppPath() + "\ICCPAService.exe" + """", AppWinStyle.MinimizedNoFocus, True, 60000) <> 0 Then
                ret = 3
                Execute_ICCPAService = ret
                Exit Function
            End If
            ' Same 10-read, 1-second poll as in frmSetup_Load. If the service key still has no
            ' DisplayName after about 10 s, the result is 4.
            z = 10
            Do While z > 0
                Try
                    RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\ICCPAService", "DisplayName", RetStr2)
                Catch ex As Exception
                    RetStr2 = ""
                End Try
                If RetStr2 = "" Then
                    z = z - 1
                    System.Threading.Thread.Sleep(1000)
                Else
                    z = 0
                End If
            Loop
            If RetStr2 = "" Then
                ret = 4
                Execute_ICCPAService = ret
                Exit Function
            End If
        Else
            Call LogManagement.WriteLog(1, "オートアップデートモードなので、サービスの再登録を行いません")
        End If

        ' A failure to start the service only changes the log text; the returned code stays 0.
        If klib.IsRunning("ICCPAService") = False Then
            'UsePolicyの起動を抑止フラグを見る
            If PgDousaMode <> 4 Then

                Call LogManagement.WriteLog(1, "[*]ICCPASERVICEを起動します。")
                Dim SC As New System.ServiceProcess.ServiceController("ICCPAService")
                Dim stret As Integer = 0
                Try
                    SC.Start()
                Catch ex As Exception
                    '起動失敗
                    stret = 1
                End Try
                SC.Close()
                If stret = 0 Then
                    Call LogManagement.WriteLog(1, "[*]ICCPASERVICEは起動しました。")
                Else
                    Call LogManagement.WriteLog(1, "[*]ICCPASERVICEの起動処理を行いました。")
                End If
            End If
        Else
            Call LogManagement.WriteLog(1, "ICCPASERVICEは起動しています。")
        End If
        Execute_ICCPAService = ret
    End Function

    ''' <summary>
    ''' Writes NewTitle as DisplayName under HKLM\s only when a non-empty DisplayName was read there
    ''' without an exception. Uninstall entries that do not exist are therefore never created.
    ''' </summary>
    Public Function SOXBOX_DispNameChg_main(ByVal NewTitle As String, ByVal s As String) As Integer
        Dim ret As Integer
        Dim StrDummy As String
        ret = 0
        Try
            RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, s, "DisplayName", StrDummy)
            Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Get DispName = " & StrDummy)
        Catch ex As Exception
            ret = 1
        End Try
        If ret = 0 And StrDummy <> "" Then
            Try
                RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, s, "DisplayName", NewTitle)
                Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Write DispName = " & NewTitle)
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Uses the mode-0 OEM name, and each branch rewrites the older entries in both the native and
    ''' the Wow6432Node uninstall views. Number 9 renames the entries of 8, 7 and 1; 8 renames those
    ''' of 7 and 1; 7 renames 1; 10 renames the default-name entry. Other numbers change nothing.
    ''' </summary>
    Public Function SOXBOX_DispNameChg() As Integer
        Dim OEMName As String
        Dim TitleName As String

        OEMName = GetOEMString(0)
        Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　処理を開始します")
        If OEMName = "PCパトロールBOX" Then
            Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　PCパトロールBOX Mode")

            TitleName = "PCパトロールBOX エージェントソフト"

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX-Plus - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX-Plus - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")
        End If
        If OEMName = "SOXBOX NX-Plus" Then
            Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　SOXBOX NX-Plus Mode")
            TitleName = "SOXBOX NX-Plus エージェントソフト"

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOXBOX NX - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")
        End If
        If OEMName = "SOXBOX NX" Then
            Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　SOXBOX NX Mode")
            TitleName = "PRIDAZO SOXBOX NX - エージェントソフト"

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト")
        End If
        '20200717 0.4版追加
        If OEMName = "エージェント" Then
            Call LogManagement.WriteLog(1, "パソコン警備隊_DispNameChg()　エージェント Mode")
            TitleName = "エージェント"

            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊")
            SOXBOX_DispNameChg_main(TitleName, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\パソコン警備隊")
        End If
        Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　処理を終了します")
    End Function
    ''' <summary>
    ''' Does the same as the number-7 branch of SOXBOX_DispNameChg, with the read-check-write steps
    ''' written out inline for each of the two views.
    ''' </summary>
    Public Function SOXBOX_DispNameChg_old() As Integer
        Dim ret As Integer
        Dim RetStr As String
        Dim StrDummy As String
        Dim OEMName As String
        Dim TitleName As String

        OEMName = GetOEMString(0)
        Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　処理を開始します")
        If OEMName = "SOXBOX NX" Then
            Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　SOXBOX NX Mode")
            TitleName = "PRIDAZO SOXBOX NX - エージェントソフト"

            ret = 0
            RetStr = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト"
            Try
                RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, RetStr, "DisplayName", StrDummy)
                Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Get DispName = " & StrDummy)
            Catch ex As Exception
                ret = 1
            End Try
            If ret = 0 And StrDummy <> "" Then
                Try
                    RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, RetStr, "DisplayName", TitleName)
                    Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Write DispName = " & TitleName)
                Catch ex As Exception

                End Try
            End If

            TitleName = "PRIDAZO SOXBOX NX - エージェントソフト"
            ret = 0
            RetStr = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\PRIDAZO SOX BOX - エージェントソフト"
            Try
                RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, RetStr, "DisplayName", StrDummy)
                Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Get DispName(Wow64) = " & StrDummy)
            Catch ex As Exception
                ret = 1
            End Try
            If ret = 0 And StrDummy <> "" Then
                Try
                    RegistryWrap.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, RetStr, "DisplayName", TitleName)
                    Call LogManagement.WriteLog(1, "SOXBOX_DispNameChg()　Write DispName(Wow64) = " & TitleName)
                Catch ex As Exception

                End Try
            End If
        End If
    End Function
    ''' <summary>
    ''' Installs the mail driver only when OPCloudUpdate is 0 and the mail option is on, and only
    ''' mode 1 installs anything. Mode 3 only logs that the work is handed on, and other modes log
    ''' an error.
    ''' </summary>
    Public Function SetReg2() As Integer
        Dim sKEy, StrDummy As String

        SetReg2 = 0
        If OPCloudUpdate = 0 Then
            If OPFMail <> 0 Then
                StrDummy = System.Environment.GetEnvironmentVariable("windir")
                If klib.isVista Then
                    StrDummy = StrDummy + "\System32\Drivers\NETPCR0.sys"
                Else
                    StrDummy = StrDummy + "\System32\Drivers\Win10Pcap.sys"
                End If
                If Dir(StrDummy, FileAttribute.Normal) = "" Then
                End If
                Select Case PgDousaMode
                    Case 1
                        'v7.0.4
                        Dim BoxSwVer As Integer
                        BoxSwVer = 0
                        ' BoxSwVer 0 runs maildrv_install.exe, 1 runs the packet-driver installer,
                        ' and 2 installs nothing. OEM numbers 1, 7, 8 and 9 start at 1. Example:
                        ' number 8 on a workstation that is not Windows 11 stays at 1.
                        If GetOEM_Number() = 1 Or GetOEM_Number() = 7 Or GetOEM_Number() = 8 Or GetOEM_Number() = 9 Then
                            BoxSwVer = 1
                            Dim r As OSVERSIONINFOEX
                            ' Tries the extended size first and retries with the basic size if the
                            ' call fails. r is a fresh local, so after the fallback wProductType
                            ' is still 0, which is not the workstation value, and the system is
                            ' handled as server-type (2).
                            r.dwOSVersionInfoSize = OSVERSIONINFOEX_SIZE
                            If GetVersionExN(r) = 0 Then
                                r.dwOSVersionInfoSize = OSVERSIONINFO_SIZE
                                GetVersionExN(r)
                            End If
                            Call LogManagement.WriteLog(1, "SOXBOXモード OSMajor=" & CStr(r.dwMajorVersion) & " OSMinor=" & CStr(r.dwMinorVersion))
                            If r.wProductType <> VER_NT_WORKSTATION Then
                                Call LogManagement.WriteLog(1, "SOXBOXモードで、Windowsサーバー系である、と判別")
                                BoxSwVer = 2
                            End If
                        End If
                        ' Windows 11 forces 2 for every OEM number, including those that would
                        ' otherwise run maildrv_install.exe.
                        If klib.isWindows11 Then
                            Call LogManagement.WriteLog(1, "Windows11を検知。メールログドライバをインストールしません。")
                            BoxSwVer = 2
                        End If

                        If BoxSwVer = 1 Then
                            If klib.isVista Then
                                sKEy = klib.GetAppPath() + "\NETPCR3.exe"
                            Else
                                sKEy = klib.GetAppPath() + "\Win10PcapInstaller.exe"
                            End If
                            If System.IO.File.Exists(sKEy) Then
                                ' The installer gets /Install and up to 60 s. maildrv_install.exe
                                ' below runs with a normal window and up to 10 s.
                                Shell("""" + sKEy + """ /Install", AppWinStyle.MinimizedNoFocus, True, 60000)
                                Call LogManagement.WriteLog(1, "メールオプションの設定をしました。ドライバインストールモード。再起動時に有効にします　モード = " & CStr(PgDousaMode))
                            Else
                                Call LogManagement.WriteLog(1, "メールオプションを設定できません。" & sKEy & "が見つかりません。　モード = " & CStr(PgDousaMode))
                            End If
                        End If
                        If BoxSwVer = 0 Then
                            sKEy = klib.GetAppPath() + "\maildrv_install.exe"
                            If System.IO.File.Exists(sKEy) Then
                                Shell("""" + sKEy + """", AppWinStyle.NormalFocus, True, 1000 * 10)
                                Call LogManagement.WriteLog(1, "メールドライバのインストールを行います。maildrv_install.exe モード=" & CStr(PgDousaMode))
                            End If
                        End If
                        If BoxSwVer = 2 Then
                            Call LogManagement.WriteLog(1, "メールドライバのインストールは行いません")
                        End If
                    Case 3
                        Call LogManagement.WriteLog(1, "メールオプションの設定をしました（VeldeFen.exeに処理委託）。再起動時に有効にします　モード = " & CStr(PgDousaMode))
                    Case Else
                        Call LogManagement.WriteLog(1, "メールオプション指定外エラー　モード = " & CStr(PgDousaMode))
                End Select
            Else
                Call LogManagement.WriteLog(1, "メールオプションの設定をしませんでした モード=" & CStr(PgDousaMode))
            End If
        End If

    End Function

    ''' <summary>
    ''' Finds the crypt option's folder through the .icccrypt file association's open command, or
    ''' else through its UninstallString, and returns -1 if both are empty. It then refreshes the
    ''' option's files from %TEMP%; copy failures are only logged, and the result is 0.
    ''' </summary>
    Public Function UpdateCryptOption() As Integer
        Dim dCmp, CrpFile As String
        Dim z As Integer
        Dim PrgFilesPath, PrgName, TmpPath, CurPath As String
        Dim StrArr(16) As String

        UpdateCryptOption = 0
        PrgFilesPath = ""
        PrgName = ""
        TmpPath = ""

        RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.ClassesRoot, ".icccrypt", "", CurPath)
        RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.ClassesRoot, CurPath + "\shell\open\command", "", PrgFilesPath)
        PrgFilesPath = Trim(PrgFilesPath)
        If PrgFilesPath = "" Then
            'PATHが設定されていない場合
            RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\パソコン警備隊 暗号化オプション", "UninstallString", PrgFilesPath)
            PrgFilesPath = Trim(PrgFilesPath)
            If PrgFilesPath = "" Then
                'ここ（オリジナルPATH設定が無い場合）の判断が、難しい
                UpdateCryptOption = -1
                Exit Function
            End If
        End If
        ' Strips every double quote, then keeps the directory part. Example:
        ' "\"C:\X\cryptarc.exe\" \"%1\"" becomes C:\X\cryptarc.exe %1, and GetDirectoryName gives
        ' C:\X.
        For z = 1 To Len(PrgFilesPath)
            dCmp = Mid(PrgFilesPath, z, 1)
            If dCmp <> """" Then
                PrgName = PrgName + dCmp
            End If
        Next
        PrgFilesPath = PrgName
        Try
            PrgFilesPath = System.IO.Path.GetDirectoryName(PrgFilesPath)
        Catch ex As Exception
            UpdateCryptOption = -1
            Exit Function
        End Try

        TmpPath = System.IO.Path.GetTempPath()
        ' If cryptarc.exe is in %TEMP%, the three new-style files are copied over the old ones and
        ' the temp copies deleted. cryptarc.exe then runs hidden with -i Cryptarc.cfg and is
        ' waited on for up to 30 s.
        If System.IO.File.Exists(TmpPath + "cryptarc.exe") Then
            'バージョンUP,新規インストール
            Try
                CrpFile = "cryptarc.exe"
                System.IO.File.Copy(TmpPath + CrpFile, (PrgFilesPath + ("\" + CrpFile)), True)
                System.IO.File.Delete(TmpPath + CrpFile)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, "err E=" & ex.Message & ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                CrpFile = "CryptArc.iac"
                System.IO.File.Copy(TmpPath + CrpFile, (PrgFilesPath + ("\" + CrpFile)), True)
                System.IO.File.Delete(TmpPath + CrpFile)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, "err E=" & ex.Message & ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                CrpFile = "Cryptarc.cfg"
                System.IO.File.Copy(TmpPath + CrpFile, (PrgFilesPath + ("\" + CrpFile)), True)
                System.IO.File.Delete(TmpPath + CrpFile)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, "err E=" & ex.Message & ex.StackTrace & " Target=" & CrpFile)
            End Try
            Shell("""" + PrgFilesPath + ("\" + "cryptarc.exe""" + " -i " + "Cryptarc.cfg"), AppWinStyle.Hide, True, 1000 * 30)
        Else
            '旧バージョンアップ
            Try
                ' Old layout: each file is copied and its temp copy deleted in separate Try
                ' blocks, so one missing file does not stop the rest. CrpMod01.exe and
                ' CrpMod02.exe are installed under new target names.
                CrpFile = "CryptSet.exe"     'エラー出ない？
                System.IO.File.Copy(TmpPath + "CryptSet.exe", PrgFilesPath + "\CryptSet.exe", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, "err E=" & ex.Message & ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "CryptSet.exe")
            Catch ex As Exception
            End Try

            Try
                CrpFile = "暗号館.exe"       'エラー出せる
                System.IO.File.Copy(TmpPath + "CrpMod01.exe", PrgFilesPath + "\暗号館.exe", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "CrpMod01.exe")
            Catch ex As Exception

            End Try
            Try
                CrpFile = "復号館.exe"       'エラー出せる
                System.IO.File.Copy(TmpPath + "CrpMod02.exe", PrgFilesPath + "\復号館.exe", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "CrpMod02.exe")
            Catch ex As Exception

            End Try

            Try
                CrpFile = "SYTAREXCrypt.ini"     'エラー出ない？
                System.IO.File.Copy(TmpPath + "SYTAREXCrypt.ini", PrgFilesPath + "\SYTAREXCrypt.ini", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "SYTAREXCrypt.ini")
            Catch ex As Exception

            End Try
            Try
                CrpFile = "StopIccc.exe"     'エラー出ない？
                System.IO.File.Copy(TmpPath + "StopIccc.exe", PrgFilesPath + "\StopIccc.exe", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "StopIccc.exe")
            Catch ex As Exception

            End Try
            Try
                CrpFile = "SYTAREXCrypt.dll"     'エラー出ない？
                System.IO.File.Copy(TmpPath + "SYTAREXCrypt.dll", PrgFilesPath + "\SYTAREXCrypt.dll", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "SYTAREXCrypt.dll")
            Catch ex As Exception

            End Try
            Try
                CrpFile = "uninstall.exe"     'エラー出ない？
                System.IO.File.Copy(TmpPath + "uninstall.exe", PrgFilesPath + "\uninstall.exe", True)
            Catch ex As Exception
                Call LogManagement.WriteLog(1, ex.StackTrace & " Target=" & CrpFile)
            End Try
            Try
                System.IO.File.Delete(TmpPath + "uninstall.exe")
            Catch ex As Exception

            End Try

            UpdateCryptOption = 0
        End If
    End Function

    ''' <summary>
    ''' The crypt option installed by hand in the agent folder (CryptSet.exe beside the agent), which
    ''' UpdateCryptOption does not find through .icccrypt or the uninstall entry: its files are
    ''' refreshed from %TEMP% the same way. Returns 0, or -1 when a file could not be replaced.
    ''' </summary>
    Public Function Update_MANCryptOption() As Integer
        Dim TmpPath As String = System.IO.Path.GetTempPath()

        Update_MANCryptOption = 0
        ' Returns 0 without doing anything when CryptSet.exe is not in the agent folder.
        If Not System.IO.File.Exists(klib.GetAppPath() + "\CryptSet.exe") Then
            Exit Function
        End If
        ' Only files present in %TEMP% are copied. A failed copy sets -1, but the loop still goes
        ' through the remaining files.
        For Each CrpFile As String In {"CryptSet.exe", "SYTAREXCrypt.ini", "SYTAREXCrypt.dll", "StopIccc.exe"}
            If System.IO.File.Exists(TmpPath + CrpFile) Then
                Try
                    System.IO.File.Copy(TmpPath + CrpFile, klib.GetAppPath() + "\" + CrpFile, True)
                    System.IO.File.Delete(TmpPath + CrpFile)
                Catch ex As Exception
                    Call LogManagement.WriteLog(1, "err E=" & ex.Message & " Target=" & CrpFile)
                    Update_MANCryptOption = -1
                End Try
            End If
        Next
    End Function

End Module
