' Builds a Conf from the SIA.conf file in the application's folder, one line at a time.
' GetConf_SIAM opens the file and hands each line, with its line number, to ParseOpt. ParseOpt
' strips the line, splits it at "=", checks the value and writes it into the Conf passed by
' reference. It also raises a module-level flag for each option it recognizes; GetConf_SIAM clears
' these flags before reading and afterwards fills every unflagged field from the constants. An
' open failure yields all defaults, while a read failure keeps what was parsed so far.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Imports AlnoNo.LogManagement

Module ConfManagement
    ' The .conf management module
    Private Const ActivateLogDefault As Boolean = True
    Private Const LogMaxSizeDefault As Integer = 200000
    Private Const MaxLogFilesDefault As Short = 4
    Private Const SendCountDownDefault As Short = 120
    Private Const RemoteHostDefault As String = "127.0.0.1"
    Private Const RemotePortDefault As Short = 2031
    Private Const AgentLocationDefault As String = "\SysInfo.exe"

    ''' <summary>
    ''' Each flag is set as soon as its key is recognized, even when the value is rejected and a
    ''' default is stored, so GetConf_SIAM never overwrites what ParseOpt already chose.
    ''' </summary>
    Private ActivateLogFound As Boolean
    Private LogMaxSizeFound As Boolean
    Private MaxLogFilesFound As Boolean
    Private SendCountDownFound As Boolean
    Private RemoteHostFound As Boolean
    Private RemotePortFound As Boolean
    Private AgentLocationFound As Boolean

    Public Function GetConf_SIAM(ByVal LogIdx As Integer) As Conf
        Dim AConf As Conf
        Dim ln As Short
        Dim RLine As String
        Dim handle As Integer

        ' The flags outlive each call, so they must be cleared first. Otherwise an option found in
        ' an earlier read would count as found now, and its field would never get the default.
        ActivateLogFound = False
        LogMaxSizeFound = False
        MaxLogFilesFound = False
        SendCountDownFound = False
        RemoteHostFound = False
        RemotePortFound = False
        AgentLocationFound = False

        ' Covers FreeFile and FileOpen, so ErrorOpenFile never has an open handle to close.
        On Error GoTo ErrorOpenFile
        ' Counts every physical line, comments and blank lines included, so warnings point at the
        ' real line. As a Short it overflows past 32767 lines, which lands in ErrorReadFile.
        ln = 1
        handle = FreeFile()
        FileOpen(handle, VB6.GetPath() & "\SIA.conf", OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        ' From here on any error, including one raised inside ParseOpt, jumps to ErrorReadFile,
        ' which closes the now-open handle.
        On Error GoTo ErrorReadFile
        While Not EOF(handle)
            RLine = LineInput(handle)
            ParseOpt(LogIdx, ln, RLine, AConf)
            ln = ln + 1
        End While

        ' Stops a failing close from re-entering the read-error handler after the loop has
        ' finished.
        On Error Resume Next
        FileClose(handle)

        If Not ActivateLogFound Then AConf.ActivateLog = True
        If Not LogMaxSizeFound Then AConf.LogMaxSize = LogMaxSizeDefault
        If Not MaxLogFilesFound Then AConf.MaxLogFiles = MaxLogFilesDefault
        If Not SendCountDownFound Then AConf.SendCountDown = SendCountDownDefault
        If Not RemoteHostFound Then AConf.RemoteHost = RemoteHostDefault
        If Not RemotePortFound Then AConf.RemotePort = RemotePortDefault
        If Not AgentLocationFound Then AConf.AgentLocation = AgentLocationDefault

        GetConf_SIAM = AConf
        Exit Function

ErrorOpenFile:

        WriteLog(LogIdx, VB6.GetPath() & "\SIA.conf - オプション　ファイル　を　あける　事が　できません　：" & Err.Description)
        AConf.ActivateLog = True
        AConf.LogMaxSize = LogMaxSizeDefault
        AConf.MaxLogFiles = MaxLogFilesDefault
        AConf.SendCountDown = SendCountDownDefault
        AConf.RemoteHost = RemoteHostDefault
        AConf.RemotePort = RemotePortDefault
        AConf.AgentLocation = AgentLocationDefault

        GetConf_SIAM = AConf
        Exit Function

' Options parsed before the failure keep their values and only the rest default; for example, a
' failure after RemotePort was read leaves the configured port in place.
ErrorReadFile:

        WriteLog(LogIdx, "オプション　ファイル　を　読む　事が　できません　：" & Err.Description)
        FileClose(handle)

        If Not ActivateLogFound Then AConf.ActivateLog = True
        If Not LogMaxSizeFound Then AConf.LogMaxSize = LogMaxSizeDefault
        If Not MaxLogFilesFound Then AConf.MaxLogFiles = MaxLogFilesDefault
        If Not SendCountDownFound Then AConf.SendCountDown = SendCountDownDefault
        If Not RemoteHostFound Then AConf.RemoteHost = RemoteHostDefault
        If Not RemotePortFound Then AConf.RemotePort = RemotePortDefault
        If Not AgentLocationFound Then AConf.AgentLocation = AgentLocationDefault

        GetConf_SIAM = AConf
        Exit Function
    End Function

    ''' <summary>
    ''' Handles one raw line: it drops comment text, splits at the first "=", matches the key
    ''' case-insensitively and stores a checked value in cfg. Numeric options reject non-numbers and
    ''' values below 1 by writing three log lines and storing the default. An unknown key is only
    ''' logged.
    ''' </summary>
    Private Sub ParseOpt(ByVal LogIdx As Integer, ByVal ln As Short, ByVal strin As String, ByRef cfg As Conf)
        ' strin will contain the next line of the options file
        ' PARSES the line, and returns the configuration values in CFG STRUCTURE

        Dim i, cnt As Integer
        Dim LeftSide As String
        Dim RightSide As String
        Dim FilteredLine As String = ""
        Dim UpCaseLeftSide As String
        Dim HackVal As String
        ' -- Control if the line is a comment --
        If Left(strin, 1) = "#" Then Exit Sub

        ' Keeps only characters with codes 33 to 126 and stops at the first "#", so blanks are
        ' removed everywhere, not just at the ends. For example, "Send Interval = 60  # seconds"
        ' becomes "SendInterval=60", and no value can contain a space.
        For cnt = 1 To Len(strin)
            If Asc(Mid(strin, cnt, 1)) = 35 Then
                Exit For ' # is the comment char
            ElseIf (Asc(Mid(strin, cnt, 1)) > 32 And Asc(Mid(strin, cnt, cnt)) < 127) Then
                FilteredLine = FilteredLine & (Mid(strin, cnt, 1))
            End If
        Next

        ' Don't process an empty line
        If FilteredLine = "" Then Exit Sub

        ' This line is filtered, and it should look to this : OPTION=VALUE
        i = InStr(1, FilteredLine, "=", vbTextCompare)
        ' A line with text but no "=" is logged with its number and otherwise ignored.
        If i = 0 Then
            WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
            WriteLog(LogIdx, "Warning: The line is: " & strin)
            Exit Sub
        Else
            ' Splitting at the first "=" keeps any later ones in the value, so "RemoteHost=a=b"
            ' gives "RemoteHost" and "a=b". A line like "=5" leaves an empty key, which falls
            ' through to the unknown-option warning.
            LeftSide = Left(FilteredLine, i - 1)
            RightSide = Right(FilteredLine, Len(FilteredLine) - i)
            ' LeftSide Is the Option, The RightSid Is the configured Value

            UpCaseLeftSide = UCase(LeftSide)


            If UpCaseLeftSide = "ACTIVATELOG" Then
                ActivateLogFound = True
                ' Values are upper-cased before comparison, so "true", "True" and "TRUE" all
                ' match.
                HackVal = UCase(RightSide)
                If HackVal = "TRUE" Then
                    cfg.ActivateLog = True
                ElseIf HackVal = "FALSE" Then
                    cfg.ActivateLog = False
                Else
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be " & Chr(34) & "True" + Chr(34) + " or " & Chr(34) & "False" & Chr(34) & " ")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(ActivateLogDefault))
                    cfg.ActivateLog = ActivateLogDefault
                End If

            ElseIf UpCaseLeftSide = "LOGMAXSIZE" Then
                LogMaxSizeFound = True
                If Not IsNumeric(RightSide) Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be a number")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
                    cfg.LogMaxSize = LogMaxSizeDefault
                ElseIf Val(RightSide) < 1 Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be bigger than 1")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
                    cfg.LogMaxSize = LogMaxSizeDefault
                Else
                    cfg.LogMaxSize = Val(RightSide)
                End If

            ElseIf UpCaseLeftSide = "MAXLOGFILES" Then
                MaxLogFilesFound = True
                If Not IsNumeric(RightSide) Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be a number")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
                    cfg.MaxLogFiles = MaxLogFilesDefault
                ElseIf Val(RightSide) < 1 Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be bigger than 0")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
                    cfg.MaxLogFiles = MaxLogFilesDefault
                Else
                    ' CShort rounds a fractional value, so "2.6" becomes 3. A number beyond the
                    ' Short range raises an overflow, which has no handler here and reaches
                    ' ErrorReadFile in GetConf_SIAM, so the remaining options get their defaults.
                    cfg.MaxLogFiles = CShort(Val(RightSide))
                End If


            ElseIf UpCaseLeftSide = "SENDINTERVAL" Then
                ' The key in the file is SendInterval, but it fills the SendCountDown field and
                ' its flag.
                SendCountDownFound = True
                If Not IsNumeric(RightSide) Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be a number")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(SendCountDownDefault))
                    cfg.SendCountDown = SendCountDownDefault
                ElseIf Val(RightSide) < 1 Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be bigger than 1")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(SendCountDownDefault))
                    cfg.SendCountDown = SendCountDownDefault
                Else
                    cfg.SendCountDown = CShort(Val(RightSide))
                End If

            ElseIf UpCaseLeftSide = "REMOTEPORT" Then
                RemotePortFound = True
                If Not IsNumeric(RightSide) Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be a number")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
                    cfg.RemotePort = RemotePortDefault
                ElseIf Val(RightSide) < 1 Then
                    WriteLog(LogIdx, "Error: Invalid value for the option " & LeftSide & " Must be bigger than 0")
                    WriteLog(LogIdx, "Error: The wrong value is: " & RightSide)
                    WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
                    cfg.RemotePort = RemotePortDefault
                Else
                    cfg.RemotePort = CInt(Val(RightSide))
                End If

            ElseIf UpCaseLeftSide = "REMOTEHOST" Then
                RemoteHostFound = True
                ' Taken without any check; even "RemoteHost=" counts as found, so the default host
                ' is not applied.
                cfg.RemoteHost = RightSide

            ElseIf UpCaseLeftSide = "AGENTLOCATION" Then
                AgentLocationFound = True
                cfg.AgentLocation = RightSide
            Else
                WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
                WriteLog(LogIdx, "Warning: The line is: " & strin)
                WriteLog(LogIdx, "Warning: The option is: " & LeftSide)
            End If

        End If
    End Sub
End Module
