' Appends timestamped lines to per-index log files in the application's Log folder and rotates a
' file that outgrows its size limit. InitLogManagement must set up an index first, and GetAppPath
' must already return the application directory. WriteLog writes and then calls Rotate, which
' renames the full file with a time suffix and prunes old copies, reading their times back through
' getTime.
Imports System.IO
Module LogManagement
    ''' <summary>
    ''' Upper bound of every per-log array, so indices 0 to 10 are valid.
    ''' </summary>
    Const LogMax As Integer = 10

    Dim WildChar(LogMax) As String
    Dim logname(LogMax) As String
    Dim LogMaxSize(LogMax) As Integer
    Dim NumOfLogs(LogMax) As Integer

    ''' <summary>
    ''' Shared scratch: getTime overwrites these during Rotate's folder scan, so Rotate fills them
    ''' for its suffix only after the scan.
    ''' </summary>
    Dim YearStr As String
    Dim MonthStr As String
    Dim DayStr As String
    Dim HoursStr As String
    Dim MinutesStr As String
    Dim SecondsStr As String

    Dim PreviousLogMessage(LogMax) As String

    ''' <summary>
    ''' A message equal to the previous one for the index is skipped and returns False, as an error
    ''' does. msg is ByRef, so the caller's variable ends up holding the timestamped line.
    ''' </summary>
    Function WriteLog(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
        On Error GoTo ExitWithError


        If PreviousLogMessage(LogIdx) = msg Then
            Exit Function
        End If
        PreviousLogMessage(LogIdx) = msg

        Dim FreeHandle As Integer
        FreeHandle = FreeFile()

        FileOpen(FreeHandle, GetAppPath() + "\Log" + logname(LogIdx), OpenMode.Append)
        ' Parts are not zero-padded, so month three prints as 3, not 03.
        msg = CStr(LTrim(RTrim(Str(Year(Now))))) + "-" + _
        CStr(LTrim(RTrim(Str(Month(Now))))) + "-" + _
        CStr(LTrim(RTrim(Str(DateAndTime.Day(Now))))) + " " + _
        CStr(LTrim(RTrim(Str(Hour(Now))))) + ":" + _
        CStr(LTrim(RTrim(Str(Minute(Now))))) + ":" + _
        CStr(LTrim(RTrim(Str(Second(Now))))) + " " + msg
        PrintLine(FreeHandle, msg)
        FileClose(FreeHandle)
        Rotate(LogIdx)
        Return True
ExitWithError:
        If FreeHandle <> 0 Then FileClose(FreeHandle)
        Return False
    End Function
    ''' <summary>
    ''' Clears the duplicate check and records the file name, the rotated-name pattern, the size
    ''' limit in kilobytes and how many files to keep.
    ''' </summary>
    Public Sub InitLogManagement(ByVal LogIdx As Integer, ByVal LogBaseName As String, ByVal MaxSize As Integer, ByVal NumLogs As Integer)
        PreviousLogMessage(LogIdx) = ""
        logname(LogIdx) = "\" + LogBaseName + ".log"
        WildChar(LogIdx) = LogBaseName & ".????.??.??.??.??.??.log"
        LogMaxSize(LogIdx) = MaxSize
        NumOfLogs(LogIdx) = NumLogs

    End Sub


    ''' <summary>
    ''' No duplicate check and no rotation, so Rotate can log through it without re-entering itself.
    ''' </summary>
    Function WriteLogNoRotate(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
        On Error GoTo ExitWithError
        Dim FreeHandle As Integer
        FreeHandle = FreeFile()

        FileOpen(FreeHandle, GetAppPath() + "\Log" + logname(LogIdx), OpenMode.Append)
        msg = CStr(LTrim(RTrim(Str(Year(Now))))) + "-" + _
        CStr(LTrim(RTrim(Str(Month(Now))))) + "-" + _
        CStr(LTrim(RTrim(Str(DateAndTime.Day(Now))))) + " " + _
        CStr(LTrim(RTrim(Str(Hour(Now))))) + ":" + _
        CStr(LTrim(RTrim(Str(Minute(Now))))) + ":" + _
        CStr(LTrim(RTrim(Str(Second(Now))))) + " " + msg
        PrintLine(FreeHandle, msg)
        FileClose(FreeHandle)
        Return True
ExitWithError:
        If FreeHandle <> 0 Then FileClose(FreeHandle)
        Return False
    End Function

    ''' <summary>
    ''' Skips while the file is at most LogMaxSize kilobytes (100 means 102400 bytes) or the limit
    ''' is zero. With NumOfLogs 5, once 4 rotated files exist the oldest is deleted, leaving 4
    ''' rotated files plus the new current log.
    ''' </summary>
    Private Sub Rotate(ByVal LogIdx As Integer)
        On Error GoTo FatalError

        Dim RetStr As String
        Dim OldestName As String
        Dim FileName As String
        Dim logpath As String
        Dim HitCount As Short
        Dim timevalue As Long
        Dim oldesttime As Long


        If CInt(FileLen(GetAppPath() + "\Log" + logname(LogIdx))) <= (LogMaxSize(LogIdx) * 1024) Or LogMaxSize(LogIdx) = 0 Then Exit Sub
        logpath = GetAppPath() + "\Log\"
        HitCount = 0
        oldesttime = Long.MaxValue
        OldestName = ""
        FileName = Dir(logpath & WildChar(LogIdx), vbArchive)
        Do While FileName <> ""
            If (FileName <> ".") And (FileName <> "..") Then
                If (GetAttr(logpath & FileName) And vbDirectory) <> vbDirectory Then
                    ' Names that do not parse give 0 and are neither counted nor deleted.
                    timevalue = getTime(FileName)
                    If timevalue > 0 Then
                        HitCount = HitCount + 1
                        If timevalue < oldesttime Then
                            OldestName = logpath + FileName
                            oldesttime = timevalue
                        End If
                    End If
                End If
            End If
            FileName = Dir()
        Loop
        If HitCount >= NumOfLogs(LogIdx) - 1 And OldestName <> "" Then
            Kill(OldestName)
        End If
        'Rotate log file
        YearStr = LTrim(RTrim(Str(Year(Now))))
        MonthStr = Right(CStr("0" + _
                ((LTrim(RTrim(Str(Month(Now))))))), 2)
        DayStr = Right(CStr("0" + _
                ((LTrim(RTrim(Str(DateAndTime.Day(Now))))))), 2)
        HoursStr = Right(CStr("0" + _
                ((LTrim(RTrim(Str(Hour(Now))))))), 2)
        MinutesStr = Right(CStr("0" + _
                (LTrim(RTrim(Str(Minute(Now)))))), 2)
        SecondsStr = Right(CStr("0" + _
                (LTrim(RTrim(Str(Second(Now)))))), 2)

        ' Drops the four-character .log and appends the zero-padded suffix, giving
        ' base.yyyy.mm.dd.hh.mm.ss.log.
        RetStr = Left(logname(LogIdx), Len(logname(LogIdx)) - 4) + "." & YearStr & "." + MonthStr + "." + DayStr + "." + HoursStr + "." + MinutesStr + "." + SecondsStr + ".log"
        ' This message lands in the file being renamed; the one after Rename starts a new current
        ' log.
        Call WriteLogNoRotate(LogIdx, "Rotating the log " & GetAppPath() + "\Log" + logname(LogIdx) + " As " + GetAppPath() + "\Log" + RetStr)
        Rename(GetAppPath() + "\Log" + logname(LogIdx), GetAppPath() + "\Log" + RetStr)
        Call WriteLogNoRotate(LogIdx, "The previous rotated log is " + GetAppPath() + "\Log" + RetStr)
        Exit Sub
FatalError:
        Call WriteLogNoRotate(LogIdx, "Error rotating the log: " + Err.Description)
        Exit Sub
    End Sub

    '   成功時、yyyymmddhhmmssの数字を返す
    '       エラー時、０を返す
    '   LogXXXXX.log

    Private Function getTime(ByRef logname As String) As Long
        ' The suffix .yyyy.mm.dd.hh.mm.ss.log is 23 characters, so Right(name, 23) starts at the
        ' year, Right(name, 18) at the month, and so on down to the seconds.
        YearStr = Left(Right(logname, 23), 4)
        MonthStr = Left(Right(logname, 18), 2)
        DayStr = Left(Right(logname, 15), 2)
        HoursStr = Left(Right(logname, 12), 2)
        MinutesStr = Left(Right(logname, 9), 2)
        SecondsStr = Left(Right(logname, 6), 2)

        If Not IsNumeric(YearStr) Or Not IsNumeric(MonthStr) Or Not IsNumeric(DayStr) Or Not IsNumeric(MinutesStr) Or Not IsNumeric(SecondsStr) Then
            getTime = 0
        Else
            ' Packing the parts as yyyymmddhhmmss makes numeric order match time order, so the
            ' smallest value is the oldest file.
            getTime = Val(YearStr) * 10000000000 + Val(MonthStr) * 100000000 + Val(DayStr) * 1000000 + Val(HoursStr) * 10000 + Val(MinutesStr) * 100 + Val(SecondsStr)
        End If
    End Function

End Module
