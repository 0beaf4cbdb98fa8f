Imports System.IO
Imports System.Diagnostics

''' <summary>
''' A folder of its own, laid out as an install, where a test runs a built exe under Mono and reads
''' what it leaves. The exe runs through a copy of the mono binary named after it, so that name
''' checks (Process.ProcessName) see it under its own name.
''' </summary>
Public Class AppRun
    Implements IDisposable

    Public Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly AppDir As String
    Public ReadOnly Procs As New List(Of Process)
    ''' <summary>Environment variables the programs run with, beside those Run sets.</summary>
    Public ReadOnly Env As New Dictionary(Of String, String)
    Private ReadOnly Runners As New List(Of String)

    Public Sub New()
        AppDir = Path.Combine(Path.GetTempPath(), "AppRun" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(AppDir, "Log"))
        Directory.CreateDirectory(Path.Combine(AppDir, "Data"))
        Directory.CreateDirectory(Path.Combine(AppDir, "Temp"))
        For Each F In Directory.GetFiles(BinDir, "System.*.dll")
            File.Copy(F, Path.Combine(AppDir, Path.GetFileName(F)))
        Next
    End Sub

    ''' <summary>Copies a built exe of the test's output under the name given (the name may pick the mode).</summary>
    Public Function Install(ExeName As String, Optional AsName As String = Nothing) As String
        AsName = If(AsName, ExeName)
        Directory.CreateDirectory(Path.GetDirectoryName(Path_(AsName)))
        File.Copy(Path.Combine(BinDir, ExeName), Path.Combine(AppDir, AsName), True)
        If File.Exists(Path.Combine(BinDir, ExeName & ".config")) Then
            File.Copy(Path.Combine(BinDir, ExeName & ".config"), Path.Combine(AppDir, AsName & ".config"), True)
        End If
        Return AsName
    End Function

    ''' <summary>Copies the program stand-in under each name; it records its runs in StandIn.log here.</summary>
    Public Sub StandIns(ParamArray Names As String())
        For Each N In Names
            Install("StandIn.exe", N)
        Next
    End Sub

    Public Function Path_(Name As String) As String
        Return Path.Combine(AppDir, Name)
    End Function

    Public Sub Write(Name As String, Text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path_(Name)))
        File.WriteAllText(Path_(Name), Text)
    End Sub

    Public Function Read(Name As String) As String
        Return If(File.Exists(Path_(Name)), File.ReadAllText(Path_(Name)), "")
    End Function

    ''' <summary>ICCWDSet.cfg pointing the program at the server on 127.0.0.1.</summary>
    Public Sub Settings(ServerPort As Integer, Optional ListenerPort As Integer = 0)
        Write("ICCWDSet.cfg", "ServerIP,127.0.0.1" & vbCrLf & "ServerPort," & ServerPort & vbCrLf &
              "ListenerPort," & ListenerPort & vbCrLf & "WindowVisible,False" & vbCrLf)
    End Sub

    ''' <summary>Runs a native program copied under another name (e.g. sleep as a process named ICCIPL).</summary>
    Public Function Native(Program As String, AsName As String, Args As String) As Process
        Run("cp", "-L " & Program & " " & AsName).WaitForExit()
        Return Run(Path_(AsName), Args)
    End Function

    ''' <summary>Starts AsName (an exe installed here) under Mono, through a mono binary of its own name.</summary>
    Public Function Start(AsName As String, Optional Args As String = "") As Process
        Dim Runner As String = Path.Combine(Path.GetDirectoryName(Path_(AsName)), Path.GetFileNameWithoutExtension(AsName))
        If Not File.Exists(Runner) Then Run("cp", "-L /usr/bin/mono " & Runner).WaitForExit()
        Runners.Add(Path.GetFileName(Runner))
        Return Run(Runner, Path_(AsName) & " " & Args)
    End Function

    ''' <summary>
    ''' Starts the management-server stand-in on Port (serving the files of Folder, if given) and
    ''' returns the lines it prints, filled as they come.
    ''' </summary>
    Public Function Server(Port As Integer, Optional Folder As String = "") As List(Of String)
        Dim Lines As New List(Of String)
        Output(Run("mono", Path.Combine(BinDir, "Server.exe") & " " & Port & " " & Folder, True), Lines)
        WaitFor(Function() Said(Lines, "listening " & Port), 20)
        Return Lines
    End Function

    ''' <summary>Collects what P prints into Lines.</summary>
    Public Shared Function Output(P As Process, Lines As List(Of String)) As Process
        AddHandler P.OutputDataReceived, Sub(s, e)
                                             If e.Data IsNot Nothing Then
                                                 SyncLock Lines
                                                     Lines.Add(e.Data)
                                                 End SyncLock
                                             End If
                                         End Sub
        P.BeginOutputReadLine()
        Return P
    End Function

    Public Shared Function Said(Lines As List(Of String), Line As String) As Boolean
        SyncLock Lines
            Return Lines.Contains(Line)
        End SyncLock
    End Function

    Private Shared ReadOnly Ports As New Random()

    ''' <summary>A free port above 32767 (past the range of a Short), with the next one free too.</summary>
    Public Shared Function FreePort() As Integer
        Do
            Dim Port As Integer = Ports.Next(61000, 65000)
            Dim L1 As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
            Dim L2 As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port + 1)
            Try
                L1.Start()
                L2.Start()
                Return Port
            Catch ex As Net.Sockets.SocketException
            Finally
                L1.Stop()
                L2.Stop()
            End Try
        Loop
    End Function

    Public Function Run(Program As String, Args As String, Optional Redirect As Boolean = False) As Process
        Dim Info As New ProcessStartInfo(Program, Args)
        Info.WorkingDirectory = AppDir
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = Redirect
        Info.RedirectStandardInput = Redirect
        Info.Environment("MONO_IOMAP") = "all"
        Info.Environment("TEMP") = Path_("Temp")
        Info.Environment("TMP") = Path_("Temp")
        Info.Environment("TMPDIR") = Path_("Temp")
        Info.Environment("MONO_REGISTRY_PATH") = Path_("Registry")
        Info.Environment("STANDIN_LOG") = Path_("StandIn.log")
        For Each E In Env
            Info.Environment(E.Key) = E.Value
        Next
        Dim P As Process = Process.Start(Info)
        Procs.Add(P)
        Return P
    End Function

    ''' <summary>Polls Cond every 200 ms until it holds or Seconds pass.</summary>
    Public Shared Function WaitFor(Cond As Func(Of Boolean), Seconds As Integer) As Boolean
        Dim Limit As DateTime = DateTime.Now.AddSeconds(Seconds)
        While DateTime.Now < Limit
            If Cond() Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return Cond()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each P In Procs
            Try
                If Not P.HasExited Then P.Kill()
            Catch
            End Try
        Next
        ' Children started through the same runner carry its name, and an orphan's zombie lingers a
        ' while: wait them out so that the next run's name checks do not see them.
        WaitFor(Function() Runners.All(Function(N) Process.GetProcessesByName(N).Length = 0), 30)
        Try
            Directory.Delete(AppDir, True)
        Catch
        End Try
    End Sub
End Class
