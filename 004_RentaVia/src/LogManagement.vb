' Keeps up to eleven independent timestamped text logs, each picked by an index into parallel
' arrays that InitLogManagement fills. WriteLog skips a repeat of the last message, appends a
' timestamped line under the application path's Log folder, then calls Rotate. Rotate renames an
' oversized log with a date-time suffix and deletes the oldest rotated copy. It writes its own
' notes through WriteLogNoRotate, so it never re-enters itself.
Option Strict Off
Option Explicit On
Module LogManagement
	''' <summary>
	''' Each array has slots 0 to 10, and all of them are keyed by the same LogIdx.
	''' </summary>
	Private WildChar(10) As String
	Private logname(10) As String
	Private LogMaxSize(10) As Integer
	Private NumOfLogs(10) As Integer
	Private PreviousLogMessage(10) As String
	
	Private Const LogMax As Integer = 10
	''' <summary>
	''' These date-part fields are shared scratch: getTime overwrites them during Rotate's scan, so
	''' Rotate rebuilds them after the scan.
	''' </summary>
	Private YearStr As String
	Private MonthStr As String
	Private DayStr As String
	Private HoursStr As String
	Private MinutesStr As String
	Private SecondsStr As String
	
	Function WriteLog(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
		On Error GoTo ErrMngr
		
		'some kind of printer bug, that makes keep repeating the message
		If PreviousLogMessage(LogIdx) = msg Then Exit Function
		' The raw text is stored before the timestamp is added, so the next identical call is
		' skipped. A skipped call returns False without writing.
		PreviousLogMessage(LogIdx) = msg
		Dim fn As Integer
		fn = FreeFile
		FileOpen(fn, VB6.GetPath() & "\Log" & logname(LogIdx), OpenMode.Append)
		' This overwrites the caller's msg because it is ByRef. The fields are not zero-padded, so
		' month 3 prints as 3.
		msg = LTrim(RTrim(Str(Year(Now)))) & "-" & LTrim(RTrim(Str(Month(Now)))) & "-" & LTrim(RTrim(Str(DateAndTime.Day(Now)))) & " " & LTrim(RTrim(Str(Hour(Now)))) & ":" & LTrim(RTrim(Str(Minute(Now)))) & ":" & LTrim(RTrim(Str(Second(Now)))) & " " & msg
		PrintLine(fn, msg)
		FileClose(fn)
		
		' Now rotate the logs
		Rotate(LogIdx)
		WriteLog = True
		Exit Function
		' return false if there's an error
ErrMngr: 
		' Any error closes the file number if one was taken and returns False instead of raising.
		If fn <> 0 Then FileClose(fn)
		WriteLog = False
	End Function
	
	''' <summary>
	''' This must run for an index before WriteLog uses it. For base name App the file is \App.log,
	''' and the pattern App.????.??.??.??.??.??.log matches its rotated copies.
	''' </summary>
	Sub InitLogManagement(ByVal LogIdx As Integer, ByVal LogBaseName As String, ByVal MaxSize As Integer, ByVal NumLogs As Integer)
		PreviousLogMessage(LogIdx) = ""
		logname(LogIdx) = "\" & LogBaseName & ".log"
		WildChar(LogIdx) = LogBaseName & ".????.??.??.??.??.??" & ".log"
		LogMaxSize(LogIdx) = MaxSize
		NumOfLogs(LogIdx) = NumLogs
	End Sub
	
	''' <summary>
	''' Does the same write without the duplicate check or rotation; Rotate uses it so its notes
	''' cannot start another rotation.
	''' </summary>
	Function WriteLogNoRotate(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
		On Error GoTo ErrMngr
		Dim fn As Integer
		fn = FreeFile
		FileOpen(fn, VB6.GetPath() & "\Log" & logname(LogIdx), OpenMode.Append)
		msg = LTrim(RTrim(Str(Year(Now)))) & "-" & LTrim(RTrim(Str(Month(Now)))) & "-" & LTrim(RTrim(Str(DateAndTime.Day(Now)))) & " " & LTrim(RTrim(Str(Hour(Now)))) & ":" & LTrim(RTrim(Str(Minute(Now)))) & ":" & LTrim(RTrim(Str(Second(Now)))) & " " & msg
		PrintLine(fn, msg)
		FileClose(fn)
		WriteLogNoRotate = True
		Exit Function
ErrMngr: 
		If fn <> 0 Then FileClose(fn)
		WriteLogNoRotate = False
	End Function
	
	Private Sub Rotate(ByVal LogIdx As Integer)
		' Checks the size of the log. If it is big, then it deletes the oldest rotated log
		' and renames the current log to the current date-time
		On Error GoTo ErrMngr
		' MaxSize is in kilobytes and 0 turns rotation off; for example, MaxSize 100 rotates once
		' the file passes 102400 bytes.
		If CInt(FileLen(VB6.GetPath() & "\Log" & logname(LogIdx))) <= LogMaxSize(LogIdx) * 1024 Or LogMaxSize(LogIdx) = 0 Then Exit Sub
		
		Dim min As Long
		Dim value As Long
		Dim Dirname, name, Getname As String
		Dim cnt As Short
		
		Dirname = VB6.GetPath() & "\Log\"
		cnt = 0
		min = Long.MaxValue
		name = ""
		' Only names whose suffix parses to a positive time are counted, and the smallest value,
		' the oldest, is remembered.
		Getname = Dir(Dirname & WildChar(LogIdx), FileAttribute.Archive)
		Do While Getname <> ""  ' Start the loop.
			' Ignore the current directory and the encompassing directory.
			If Getname <> "." And Getname <> ".." Then
				'  Use bitwise comparison to make sure Getname is not a directory.
				If (GetAttr(Dirname & Getname) And FileAttribute.Directory) <> FileAttribute.Directory Then
					value = getTime(Getname)
					If value > 0 Then
						cnt = cnt + 1
						If value < min Then
							name = Dirname & Getname
							min = value
						End If
					End If
				End If
			End If
			Getname = Dir()  ' Get next entry.
		Loop
		' Keeps at most NumLogs-1 rotated files, so the current log makes NumLogs in all. With
		' NumLogs 5 and four rotated files present, the oldest is deleted before the rename.
		If cnt >= NumOfLogs(LogIdx) - 1 And name <> "" Then Kill(name)
		YearStr = LTrim(RTrim(Str(Year(Now))))
		MonthStr = Right("0" & LTrim(RTrim(Str(Month(Now)))), 2)
		DayStr = Right("0" & LTrim(RTrim(Str(DateAndTime.Day(Now)))), 2)
		HoursStr = Right("0" & LTrim(RTrim(Str(Hour(Now)))), 2)
		MinutesStr = Right("0" & LTrim(RTrim(Str(Minute(Now)))), 2)
		SecondsStr = Right("0" & LTrim(RTrim(Str(Second(Now)))), 2)
		Dim newlogname As String
		' Drops the 4-character .log and appends the zero-padded time, so \App.log becomes
		' \App.YYYY.MM.DD.HH.MM.SS.log, the form getTime parses.
		newlogname = Left(logname(LogIdx), Len(logname(LogIdx)) - 4) & "." & YearStr & "." & MonthStr & "." & DayStr & "." & HoursStr & "." & MinutesStr & "." & SecondsStr & ".log"
		
		' Written before the rename, this note ends the rotated file; the note after the rename
		' starts the fresh log.
		WriteLogNoRotate(LogIdx, "Rotating the log " & VB6.GetPath() & "\Log" & logname(LogIdx) & " As " & VB6.GetPath() & "\Log" & newlogname)
		
		Rename(VB6.GetPath() & "\Log" & logname(LogIdx), VB6.GetPath() & "\Log" & newlogname)
		WriteLogNoRotate(LogIdx, "The previous rotated log is " & VB6.GetPath() & "\Log" & newlogname)
		Exit Sub
ErrMngr: 
		' Errors are written into the log itself rather than raised to WriteLog.
		WriteLogNoRotate(LogIdx, "Error rotating the log: " & Err.Description)
	End Sub
	Private Function getTime(ByRef logname As String) As Long
		'Retrieves the date and time of the log
		YearStr = Left(Right(logname, 23), 4)
		MonthStr = Left(Right(logname, 18), 2)
		DayStr = Left(Right(logname, 15), 2)
		HoursStr = Left(Right(logname, 12), 2)
		MinutesStr = Left(Right(logname, 9), 2)
		SecondsStr = Left(Right(logname, 6), 2)
		' A name whose fields are not numeric yields 0, which Rotate ignores.
		If Not IsNumeric(YearStr) Or Not IsNumeric(MonthStr) Or Not IsNumeric(DayStr) Or Not IsNumeric(MinutesStr) Or Not IsNumeric(SecondsStr) Then
			getTime = 0
		Else
			' Packs the fields as YYYYMMDDHHMMSS in one Long, so numeric order is time order;
			' month 3, day 5, 09:07:02 adds 305090702 below the year part.
			getTime = CLng(Val(YearStr) * 10000000000L + Val(MonthStr) * 100000000L + Val(DayStr) * 1000000L + Val(HoursStr) * 10000L + Val(MinutesStr) * 100L + Val(SecondsStr))
		End If
	End Function
End Module
