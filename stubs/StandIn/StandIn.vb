' Stand-in for the suite's programs that are not part of this code (NpLaunch.exe, SYTAREXPkSYS.exe,
' SYTAREXPkUSA.exe, RbtMsgU.exe, AlnoNoH.exe, SYTAREXAnuKKros.exe, HideRun.exe, MakeSC.exe,
' myselfupdate.exe, ...). Copied under the name a run needs, it appends one line, its own file name
' and its arguments, to StandIn.log beside it (or to the file that STANDIN_LOG names), and exits 0.
Module StandIn
    Sub Main()
        Dim ExePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim Args As String() = Environment.GetCommandLineArgs()
        Dim Line As String = System.IO.Path.GetFileName(ExePath)
        For i As Integer = 1 To Args.Length - 1
            Line = Line & " " & Args(i)
        Next
        Dim LogFile As String = Environment.GetEnvironmentVariable("STANDIN_LOG")
        If String.IsNullOrEmpty(LogFile) Then LogFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ExePath), "StandIn.log")
        System.IO.File.AppendAllText(LogFile, Line & vbLf)
    End Sub
End Module
