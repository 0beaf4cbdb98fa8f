' Loads the monitor options from LogOnOffMonitor.conf and the sysinfo options from Sysinfo.conf,
' both in the application's folder, into a Conf structure. GetConf and GetConf_SysInfo each clear
' the module-level Found flags and pass every line, with its 1-based number, to their own parser.
' The parser writes the matching Conf field and raises that option's flag, and the loader then
' fills every unflagged field from the default constants. The flags are shared module state used
' by both loaders, so interleaved loads would mix their flags. A file that cannot be opened yields
' defaults only; an error while reading stops parsing, keeps what was already set and defaults the
' rest.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6.Support
Module ConfFileManagement
	
	'**************************************************************************
	'
	' DEFAULT CONFIG LOADED IF AN OPTION IS NOT PRESENT ON FILE
	'
	'**************************************************************************
	
	'monitor default values
	' connection default timeout, in seconds
	Private Const ConnectionTimeOutDefault As Short = 300
	
	' default timeout between two sends, in minutes
	Private Const SendCountDownDefault As Short = 10
	
	'remote computer host address
	Private Const RemoteHostDefault As String = "127.0.0.1"
	
	'remote computer port
	Private Const RemotePortDefault As Short = 2031
	
	'max log size
	Private Const LogMaxSizeDefault As Integer = 1000
	
	' default max number of log files
	Private Const MaxLogFilesDefault As Short = 4
	
	'monitor default option found variables
	Private ConnectionTimeOutFound As Boolean
	Private SendCountDownFound As Boolean
	Private RemoteHostFound As Boolean
	Private RemotePortFound As Boolean
	Private LogMaxSizeFound As Boolean
	Private MaxLogFilesFound As Boolean
	
	'sysinfo conf defualt values
	' file default values
	' activate the log
	Private Const ActivateLogDefault As Boolean = True
	
	Private Const SysInfoTimeOutDefault As Short = 120

	' sysinfo conf found variables
	Private ActivateLogFound As Boolean
	Private SysInfoTimeOutFound As Boolean

	
	'**************************************************************************
	' GET CONFIG FROM FILE
	'**************************************************************************
	Public Function GetConf(ByVal LogIdx As Integer) As Conf
		' Output starts with every field at its zero value; this loader never sets ActivateLog,
		' SysInfoTimeOut or AgentLocation, so callers get False, 0 and Nothing for them.
		Dim Output As Conf
		
		' Clear flags left over from an earlier load. A parser sets a flag as soon as the option
		' name appears, even when it rejects the value, because it then stores the default itself;
		' the checks after the loop only fill fields whose flag stayed False.
		ConnectionTimeOutFound = False
		SendCountDownFound = False
		RemoteHostFound = False
		RemotePortFound = False
		LogMaxSizeFound = False
		MaxLogFilesFound = False
		
		'------------------------------
		' get monitor conf from file
		'------------------------------
		
		On Error GoTo conf_not_exist
		Dim Linein As String
		Dim LineNo As Short = 1
		
		' FreeFile hands out an unused file number, so this handle cannot clash with files opened
		' elsewhere.
		Dim FreeNo As Integer = FreeFile
		' VB6.GetPath gives the application's folder, so the file is looked for beside the program
		' rather than in the working directory.
		FileOpen(FreeNo, VB6.GetPath & "\LogOnOffMonitor.conf", OpenMode.Input)
		
		' parse options file
		On Error GoTo input_conf_error
		
		Do While Not EOF(FreeNo)
			Linein = LineInput(FreeNo)
			' Output is passed ByRef, so each recognised line writes straight into it; a repeated
			' option overwrites the earlier value.
			ParseOpt(LogIdx, LineNo, Linein, Output)
			LineNo = LineNo + 1
		Loop 
		
		' close option file
		On Error Resume Next ' ignore errors
		
		FileClose(FreeNo)
		
		' check for empty values
		If Not ConnectionTimeOutFound Then
			Output.ConnectionTimeOut = ConnectionTimeOutDefault
		End If
		
		If Not SendCountDownFound Then
			' The default is in minutes and the field in seconds: 10 * 60 stores 600.
			Output.SendCountDown = SendCountDownDefault * 60
		End If
		
		If Not RemoteHostFound Then
			Output.RemoteHost = RemoteHostDefault
		End If
		
		If Not RemotePortFound Then
			Output.RemotePort = RemotePortDefault
		End If
		
		If Not LogMaxSizeFound Then
			Output.LogMaxSize = LogMaxSizeDefault
		End If
		
		If Not MaxLogFilesFound Then
			Output.MaxLogFiles = MaxLogFilesDefault
		End If
		
		' return result
		GetConf = Output
		Exit Function
		
		
' No file was opened, so there is nothing to close; every field this loader handles gets its
' default.
conf_not_exist: 
		WriteLog(LogIdx, "オプション　ファイル　を　あける　事が　できません　：" & Err.Description)
		Output.ConnectionTimeOut = ConnectionTimeOutDefault
		Output.SendCountDown = SendCountDownDefault * 60
		Output.RemoteHost = RemoteHostDefault
		Output.RemotePort = RemotePortDefault
		Output.LogMaxSize = LogMaxSizeDefault
		Output.MaxLogFiles = MaxLogFilesDefault
		GetConf = Output
		Exit Function
		
' Parsing stops at the failing line and the handler never resumes, so later lines are not read.
input_conf_error: 
		WriteLog(LogIdx, "オプション　ファイル　を　読む　事が　できません　：" & Err.Description)
		FileClose(FreeNo)
		
		' check for empty values
		If Not ConnectionTimeOutFound Then
			Output.ConnectionTimeOut = ConnectionTimeOutDefault
		End If
		
		If Not SendCountDownFound Then
			Output.SendCountDown = SendCountDownDefault * 60
		End If
		
		If Not RemoteHostFound Then
			Output.RemoteHost = RemoteHostDefault
		End If
		
		If Not RemotePortFound Then
			Output.RemotePort = RemotePortDefault
		End If
		
		If Not LogMaxSizeFound Then
			Output.LogMaxSize = LogMaxSizeDefault
		End If
		
		If Not MaxLogFilesFound Then
			Output.MaxLogFiles = MaxLogFilesDefault
		End If
		
		GetConf = Output
	End Function
	
	' parse option line
	Private Sub ParseOpt(ByVal LogIdx As Integer, ByVal ln As Short, ByVal strin As String, ByRef cfg As Conf)
		Dim intPos As Integer
		Dim CharCount As Integer
		Dim strOptName As String
		Dim strOptValue As String
		Dim clean As String = ""
		
		' continue if line isn't a comment line
		If VB.Left(strin, 1) = "#" Then
			Exit Sub
		End If
		
		' remove extra spaces and comments ("#")
		For CharCount = 1 To Len(strin)
			' Keeps only characters with codes 33 to 126 and stops at the first '#', so spaces,
			' tabs and other characters are dropped everywhere, not just at the ends: 'Remote Host
			' = my pc  # x' becomes 'RemoteHost=mypc'.
			If Asc(Mid(strin, CharCount, 1)) = 35 Then
				Exit For
			End If
			If (Asc(Mid(strin, CharCount, 1)) > 32) And (Asc(Mid(strin, CharCount, CharCount)) < 127) Then
				clean = clean & Mid(strin, CharCount, 1)
			End If
		Next CharCount
		
		' continue if line isn't a blank line
		If clean = "" Then
			' Lines holding only spaces or a comment are skipped without a warning.
			Exit Sub
		End If
		
		' search for "="
		intPos = InStr(1, clean, "=", vbTextCompare)
		' Only the first '=' splits the line, so 'RemoteHost=a=b' gives the name 'RemoteHost' and
		' the value 'a=b'.
		If intPos = 0 Then
			WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
			WriteLog(LogIdx, "Warning: The line is: " & strin)
			Exit Sub
		End If
		
		' separate option name and value
		strOptName = VB.Left(clean, intPos - 1)
		' An empty value, as in 'RemotePort=', stays an empty string, which IsNumeric rejects, so
		' the default is used.
		strOptValue = VB.Right(clean, Len(clean) - intPos)
		
		' find and parse option
		Select Case UCase(strOptName)
			' ConnectionTimeOut
			Case "CONNECTIONTIMEOUT"
				' UCase on the name makes option names case-insensitive. Values from 1 to 32767
				' are stored; 0, negatives and text fall back to the default with a logged error.
				' A fractional value is rounded on storing (2.5 stores 2), and a value above 32767
				' overflows the Short and ends the read in the caller's input_conf_error.
				ConnectionTimeOutFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(ConnectionTimeOutDefault))
					cfg.ConnectionTimeOut = ConnectionTimeOutDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 1")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(ConnectionTimeOutDefault))
					cfg.ConnectionTimeOut = ConnectionTimeOutDefault
				Else
					cfg.ConnectionTimeOut = Val(strOptValue)
				End If
				
				' RemotePort
			Case "REMOTEPORT"
				' Only values below 1 are rejected: RemotePort=8080 stores 8080, while
				' RemotePort=0 logs an error and stores 2031.
				RemotePortFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
					cfg.RemotePort = RemotePortDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 0")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
					cfg.RemotePort = RemotePortDefault
				Else
					cfg.RemotePort = Val(strOptValue)
				End If
				
				' RemoteHost
			Case "REMOTEHOST"
				' The text is taken as written: 'RemoteHost=' stores an empty string and, because
				' the flag is now set, the loader does not replace it with the default.
				RemoteHostFound = True
				cfg.RemoteHost = strOptValue
				
				' SendCountDown
			Case "SENDINTERVAL"
				' The file gives minutes and the field holds seconds: SendInterval=5 stores 300. A
				' rejected or absent value stores 600. Any value above 546 overflows the Short.
				SendCountDownFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(SendCountDownDefault))
					cfg.SendCountDown = 10 * 60
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 1")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(SendCountDownDefault))
					cfg.SendCountDown = 10 * 60
				Else
					cfg.SendCountDown = Val(strOptValue) * 60
				End If
				
				' LogMaxSize
			Case "LOGMAXSIZE"
				' LogMaxSize goes into an Integer, so values up to 2147483647 are stored as given;
				' larger ones overflow and end the read.
				LogMaxSizeFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
					cfg.LogMaxSize = LogMaxSizeDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 1")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
					cfg.LogMaxSize = LogMaxSizeDefault
				Else
					cfg.LogMaxSize = Val(strOptValue)
				End If
				
				' MaxLogFiles
			Case "MAXLOGFILES"
				' MaxLogFiles is a Short, so it follows the same 1 to 32767 range as
				' ConnectionTimeOut.
				MaxLogFilesFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
					cfg.MaxLogFiles = MaxLogFilesDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 0")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
					cfg.MaxLogFiles = MaxLogFilesDefault
				Else
					cfg.MaxLogFiles = Val(strOptValue)
				End If
				
				' Catch all other options
			Case Else
				' Unknown names, including sysinfo-only options such as ActivateLog, are logged
				' with their line number and otherwise ignored.
				WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
				WriteLog(LogIdx, "Warning: The line is: " & strin)
				WriteLog(LogIdx, "Warning: The option is: " & strOptName)
				
		End Select
	End Sub
	
	'**************************************************************************
	' GET CONFIG FILE
	'**************************************************************************
	Public Function GetConf_SysInfo(ByVal LogIdx As Integer) As Conf
		' Output starts zeroed; this loader never sets SendCountDown, so it is returned as 0.
		Dim Output As Conf
		
		' Reset only the flags this loader checks; SendCountDownFound keeps whatever GetConf last
		' left in it, and nothing here reads it.
		ActivateLogFound = False
		LogMaxSizeFound = False
		MaxLogFilesFound = False
		ConnectionTimeOutFound = False
		SysInfoTimeOutFound = False
		RemoteHostFound = False
		RemotePortFound = False
		
		'------------------------------
		' get sysinfo conf from file
		'------------------------------
		On Error GoTo conf_not_exist
		Dim Linein As String
		Dim LineNo As Short = 1
		
		Dim FreeNo As Integer = FreeFile
		' Sysinfo.conf is looked for in the application's folder, beside LogOnOffMonitor.conf.
		FileOpen(FreeNo, VB6.GetPath & "\Sysinfo.conf", OpenMode.Input)
		
		' parse options file
		On Error GoTo input_conf_error
		
		' An error in this loop, including an overflow inside ParseOpt_SysInfo, ends reading at
		' input_conf_error with earlier options kept.
		Do While Not EOF(FreeNo)
			Linein = LineInput(FreeNo)
			ParseOpt_SysInfo(LogIdx, LineNo, Linein, Output)
			LineNo = LineNo + 1
		Loop 
		
		' close option file
		On Error Resume Next ' ignore errors
		
		FileClose(FreeNo)
		
		' check for empty values
		If Not ActivateLogFound Then
			Output.ActivateLog = ActivateLogDefault
		End If
		
		If Not LogMaxSizeFound Then
			Output.LogMaxSize = LogMaxSizeDefault
		End If
		
		If Not MaxLogFilesFound Then
			Output.MaxLogFiles = MaxLogFilesDefault
		End If
		
		If Not ConnectionTimeOutFound Then
			Output.ConnectionTimeOut = ConnectionTimeOutDefault
		End If
		
		If Not SysInfoTimeOutFound Then
			Output.SysInfoTimeOut = SysInfoTimeOutDefault
		End If
		
		If Not RemoteHostFound Then
			Output.RemoteHost = RemoteHostDefault
		End If
		
		If Not RemotePortFound Then
			Output.RemotePort = RemotePortDefault
		End If
		
		' return result
		GetConf_SysInfo = Output
		Exit Function
		
conf_not_exist: 
		' if no file present set defaults
		WriteLog(LogIdx, "オプション　ファイル　を　あける　事が　できません　：" & Err.Description)
		' ActivateLog defaults to True, so logging stays on when the file cannot be opened.
		Output.ActivateLog = ActivateLogDefault
		Output.LogMaxSize = LogMaxSizeDefault
		Output.MaxLogFiles = MaxLogFilesDefault
		Output.ConnectionTimeOut = ConnectionTimeOutDefault
		Output.SysInfoTimeOut = SysInfoTimeOutDefault
		Output.RemoteHost = RemoteHostDefault
		Output.RemotePort = RemotePortDefault
		GetConf_SysInfo = Output
		Exit Function
		
input_conf_error: 
		' if file present with invalid options
		WriteLog(LogIdx, "オプション　ファイル　を　読む　事が　できません　：" & Err.Description)
		' The file number is released before the unset fields are filled from their defaults.
		FileClose(FreeNo)
		
		' check for empty values
		If Not ActivateLogFound Then
			Output.ActivateLog = ActivateLogDefault
		End If
		
		If Not LogMaxSizeFound Then
			Output.LogMaxSize = LogMaxSizeDefault
		End If
		
		If Not MaxLogFilesFound Then
			Output.MaxLogFiles = MaxLogFilesDefault
		End If
		
		If Not ConnectionTimeOutFound Then
			Output.ConnectionTimeOut = ConnectionTimeOutDefault
		End If
		
		If Not SysInfoTimeOutFound Then
			Output.SysInfoTimeOut = SysInfoTimeOutDefault
		End If
		
		If Not RemoteHostFound Then
			Output.RemoteHost = RemoteHostDefault
		End If
		
		If Not RemotePortFound Then
			Output.RemotePort = RemotePortDefault
		End If
		
		GetConf_SysInfo = Output
	End Function
	
	' parse option line
	Private Sub ParseOpt_SysInfo(ByVal LogIdx As Integer, ByVal ln As Short, ByVal strin As String, ByRef cfg As Conf)
		Dim intPos As Integer
		Dim CharCount As Integer
		Dim strOptName As String
		Dim strOptValue As String
		Dim clean As String = ""
		
		' skip comment line
		If VB.Left(strin, 1) = "#" Then
			Exit Sub
		End If
		
		' remove extra spaces and comments ("#")
		For CharCount = 1 To Len(strin)
			' Same cleaning as ParseOpt: keep characters with codes 33 to 126 up to the first '#'.
			If Asc(Mid(strin, CharCount, 1)) = 35 Then
				Exit For
			End If
			If (Asc(Mid(strin, CharCount, 1)) > 32) And (Asc(Mid(strin, CharCount, CharCount)) < 127) Then
				clean = clean & Mid(strin, CharCount, 1)
			End If
		Next CharCount
		
		' skip empty line
		If clean = "" Then
			Exit Sub
		End If
		
		' search for "="
		intPos = InStr(1, clean, "=", vbTextCompare)
		If intPos = 0 Then
			WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
			WriteLog(LogIdx, "Warning: The line is: " & strin)
			Exit Sub
		End If
		
		' separate option name and value
		strOptName = VB.Left(clean, intPos - 1)
		strOptValue = VB.Right(clean, Len(clean) - intPos)
		
		' find and parse option
		Select Case UCase(strOptName)
			
			'ActivateLog
			Case "ACTIVATELOG"
				' The value is compared after UCase, so 'true' and 'TRUE' both count, but '1' or
				' 'yes' is rejected and the default True is used.
				ActivateLogFound = True
				Select Case UCase(strOptValue)
					Case "TRUE"
						cfg.ActivateLog = True
					Case "FALSE"
						cfg.ActivateLog = False
					Case Else
						WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be ""True"" or ""False"" ")
						WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
						WriteLog(LogIdx, "Warning: Using default value: " & Str(ActivateLogDefault))
						cfg.ActivateLog = ActivateLogDefault
				End Select
				
				' LogMaxSize
			Case "LOGMAXSIZE"
				LogMaxSizeFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
					cfg.LogMaxSize = LogMaxSizeDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 1")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(LogMaxSizeDefault))
					cfg.LogMaxSize = LogMaxSizeDefault
				Else
					cfg.LogMaxSize = Val(strOptValue)
				End If
				
				' MaxLogFiles
			Case "MAXLOGFILES"
				MaxLogFilesFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
					cfg.MaxLogFiles = MaxLogFilesDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 0")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(MaxLogFilesDefault))
					cfg.MaxLogFiles = MaxLogFilesDefault
				Else
					cfg.MaxLogFiles = Val(strOptValue)
				End If
				
				' ConnectionTimeOut
			Case "CONNECTIONTIMEOUT"
				ConnectionTimeOutFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(ConnectionTimeOutDefault))
					cfg.ConnectionTimeOut = ConnectionTimeOutDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 1")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(ConnectionTimeOutDefault))
					cfg.ConnectionTimeOut = ConnectionTimeOutDefault
				Else
					cfg.ConnectionTimeOut = Val(strOptValue)
				End If
				
				' SysInfoTimeOut
			Case "SYSINFOTIMEOUT"
				' SysInfoTimeOut takes 1 to 32767 and is stored as written, with no unit
				' conversion.
				SysInfoTimeOutFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(SysInfoTimeOutDefault))
					cfg.SysInfoTimeOut = SysInfoTimeOutDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 0")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(SysInfoTimeOutDefault))
					cfg.SysInfoTimeOut = SysInfoTimeOutDefault
				Else
					cfg.SysInfoTimeOut = Val(strOptValue)
				End If
				
				' RemotePort
			Case "REMOTEPORT"
				' Only values below 1 are rejected here, as in ParseOpt.
				RemotePortFound = True
				If Not IsNumeric(strOptValue) Then
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be a number")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
					cfg.RemotePort = RemotePortDefault
				ElseIf Val(strOptValue) < 1 Then 
					WriteLog(LogIdx, "Error: Invalid value for the option " & strOptName & " Must be bigger than 0")
					WriteLog(LogIdx, "Error: The wrong value is: " & strOptValue)
					WriteLog(LogIdx, "Warning: Using default value: " & Str(RemotePortDefault))
					cfg.RemotePort = RemotePortDefault
				Else
					cfg.RemotePort = Val(strOptValue)
				End If
				
				' RemoteHost
			Case "REMOTEHOST"
				RemoteHostFound = True
				cfg.RemoteHost = strOptValue
				
				' catch all other options
			Case Else
				' SendInterval is not known to this parser and is reported as an invalid option.
				WriteLog(LogIdx, "Warning: the configuration file contain an invalid option at line " & Str(ln))
				WriteLog(LogIdx, "Warning: The line is: " & strin)
				WriteLog(LogIdx, "Warning: The option is: " & strOptName)
		End Select
	End Sub
End Module
