' Appends timestamped lines to per-index log files in the application's Log folder, and rotates a
' file into a timestamped copy once it grows past a size limit. InitLogManagement must run for an
' index before any write, because it sets the file name, the rotation wildcard, the size limit in
' KB and the file count. WriteLog skips a message that repeats the previous one, appends the line,
' then calls Rotate. Rotate counts the rotated copies, deletes the oldest when the limit is
' reached, renames the current file and logs through WriteLogNoRotate, so rotation never recurses.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Reflection
Imports System.ServiceProcess

Module LogManagement
    ''' <summary>
    ''' Arrays sized with LogMax have 11 slots, so valid indexes are 0 through 10.
    ''' </summary>
    Private Const LogMax As Int32 = 10
    ''' <summary>
    ''' Dir pattern that matches only the rotated copies built by Rotate.
    ''' </summary>
    Private WildChar(LogMax) As String
    ' ログファイル名
    Private logname(LogMax) As String
    ' ログファイルの最大サイズ
    Private LogMaxSize(LogMax) As Int32
    ' ログファイルの数
    Private NumOfLogs(LogMax) As Int32

    ''' <summary>
    ''' Last message written for each index, used to drop consecutive duplicates.
    ''' </summary>
    Private PreviousLogMessage(LogMax) As String
    ''' <summary>
    ''' Scratch fields shared by Rotate and getTime; each call overwrites them before use.
    ''' </summary>
    Private YearStr As String
    Private MonthStr As String
    Private DayStr As String
    Private HoursStr As String
    Private MinutesStr As String
    Private SecondsStr As String

    ' ログファイルへの書込み
    Public Function WriteLog(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
        On Error GoTo Err_handle

        ' An empty first message is also dropped, since InitLogManagement resets this entry to "".
        If PreviousLogMessage(LogIdx) = msg Then
            Return False
        Else
            PreviousLogMessage(LogIdx) = msg
        End If

        Dim no As Integer = FreeFile()
        ' logname starts with "\", so the path ends in "\Log\name.log"; Append creates the file if
        ' absent.
        FileOpen(no, klib.GetAppPath & "\Log" & logname(LogIdx), OpenMode.Append)
        ' msg is ByRef, so the caller's variable gets the timestamped text. Str adds a leading
        ' space, which the trims remove, and parts are not zero-padded.
        msg = LTrim(RTrim(Str(Year(Now)))) & "-" & _
            LTrim(RTrim(Str(Month(Now)))) & "-" & _
            LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Day(Now)))) & " " & _
            LTrim(RTrim(Str(Hour(Now)))) & ":" & _
            LTrim(RTrim(Str(Minute(Now)))) & ":" & _
            LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Second(Now)))) & " " & _
            msg
        PrintLine(no, msg)
        FileClose(no)

        ' ローテーションが必要かしらべる
        Rotate(LogIdx)
        Return True
Err_handle:
        ' no is set before FileOpen, so a handle is closed only if one was allocated.
        If no <> 0 Then FileClose(no)
        Return False
    End Function

    Public Sub InitLogManagement(ByVal LogIdx As Integer, ByVal LogBaseName As String, ByVal MaxSize As Integer, ByVal NumLogs As Integer)
        PreviousLogMessage(LogIdx) = ""
        ' ログファイル名
        logname(LogIdx) = "\" & LogBaseName & ".log"
        ' The seven wildcard groups match the year.month.day.hour.minute.second suffix that Rotate
        ' appends.
        WildChar(LogIdx) = LogBaseName & ".????.??.??.??.??.??.log"
        ' ログファイルの最大サイズ
        LogMaxSize(LogIdx) = MaxSize
        ' ログファイルの数
        NumOfLogs(LogIdx) = NumLogs

    End Sub

    ' シンプルログファイルへの書込み
    Public Function WriteLogNoRotate(ByVal LogIdx As Integer, ByRef msg As String) As Boolean
        On Error GoTo Err_handle

        Dim no As Integer = FreeFile()
        ' Has no duplicate check and no Rotate call, so Rotate can log through it without
        ' recursing.
        FileOpen(no, klib.GetAppPath & "\Log" & logname(LogIdx), OpenMode.Append)
        msg = LTrim(RTrim(Str(Year(Now)))) & "-" & _
                        LTrim(RTrim(Str(Month(Now)))) & "-" & _
                        LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Day(Now)))) & " " & _
                        LTrim(RTrim(Str(Hour(Now)))) & ":" & _
                        LTrim(RTrim(Str(Minute(Now)))) & ":" & _
                        LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Second(Now)))) & " " & _
                        msg
        PrintLine(no, msg)
        FileClose(no)
        Return True
Err_handle:
        If no <> 0 Then FileClose(no)
        Return False
    End Function

    Private Sub Rotate(ByVal LogIdx As Int32)
        On Error GoTo Err_handle
        Dim filelen As Int32
        Dim filetime As Int64
        ' File size in bytes is compared with the limit in KB. A MaxSize of 100 rotates once the
        ' file exceeds 102400 bytes, and 0 turns rotation off.
        filelen = Microsoft.VisualBasic.FileLen(klib.GetAppPath & "\Log" & logname(LogIdx))
        ' でかくないなら、なにもせんほうがよかです
        If ((filelen <= LogMaxSize(LogIdx) * 1024) Or (LogMaxSize(LogIdx) = 0)) Then Exit Sub
        ' でかすぎるのでローテーションしよ

        Dim NumExisting As Int16 = 0

        Dim oldestlogname As String = ""
        Dim dir_name As String
        Dim NewFileName As String

        Dim logpath As String = klib.GetAppPath() & "\Log\"

        ' Any valid packed time is below this, so the first match becomes the oldest.
        Dim MinCount As Int64 = [Int64].MaxValue

        dir_name = Dir(logpath & WildChar(LogIdx), vbArchive)
        Do Until dir_name = ""
            If dir_name <> "." And dir_name <> ".." Then
                If (GetAttr(logpath & dir_name) And vbDirectory) <> vbDirectory Then
                    ' Names whose date parts are not numeric return 0 and are neither counted nor
                    ' deleted.
                    filetime = getTime(dir_name)
                    If filetime > 0 Then
                        NumExisting = NumExisting + 1
                        If filetime < MinCount Then
                            oldestlogname = logpath & dir_name
                            MinCount = filetime
                        End If
                    End If
                End If
            End If
            dir_name = Dir()
        Loop

        ' ログファイルの数が上限に達していたら一番古いのログファイルを消す
        If (NumExisting >= NumOfLogs(LogIdx) - 1) And oldestlogname <> "" Then
            Kill(oldestlogname)
        End If

        YearStr = LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Year(Now))))
        ' Prefixing "0" and keeping two characters pads, so "7" becomes "07".
        MonthStr = Microsoft.VisualBasic.Right("0" & LTrim(RTrim(Str(Month(Now)))), 2)
        DayStr = Microsoft.VisualBasic.Right("0" & LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Day(Now)))), 2)
        HoursStr = Microsoft.VisualBasic.Right("0" & LTrim(RTrim(Str(Hour(Now)))), 2)
        MinutesStr = Microsoft.VisualBasic.Right("0" & LTrim(RTrim(Str(Minute(Now)))), 2)
        SecondsStr = Microsoft.VisualBasic.Right("0" & LTrim(RTrim(Str(Microsoft.VisualBasic.DateAndTime.Second(Now)))), 2)
        ' Drops ".log" from "\app.log" and appends the padded timestamp, giving
        ' "\app.YYYY.MM.DD.hh.mm.ss.log".
        NewFileName = Left(logname(LogIdx), Microsoft.VisualBasic.Len(logname(LogIdx)) - 4) & "." & YearStr & "." & _
            MonthStr & "." & DayStr & "." & HoursStr & "." & MinutesStr & "." & SecondsStr & ".log"

        Dim tmp_msg As String = "Rotating the log " & klib.GetAppPath & "\Log" & logname(LogIdx) & " As " & _
                                klib.GetAppPath() & "\Log" & NewFileName
        ' Written before the rename, so this line closes out the rotated copy. The line written
        ' after the rename starts a fresh file.
        WriteLogNoRotate(LogIdx, tmp_msg)
        Rename(klib.GetAppPath & "\Log" & logname(LogIdx), klib.GetAppPath() & "\Log" & NewFileName)
        WriteLogNoRotate(LogIdx, "The previous rotated log is " & klib.GetAppPath() & "\Log" & NewFileName)
        Exit Sub

Err_handle:
        ' Failures are logged without rotation, so the original file stays in place.
        WriteLogNoRotate(LogIdx, "Error rotating the log: " & Err.Description)

    End Sub

    ' Convert a logname to a time value
    Private Function getTime(ByRef logname As String) As Int64
        ' The suffix "YYYY.MM.DD.hh.mm.ss.log" is 23 characters, so each field is read by its
        ' offset from the end.
        YearStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 23), 4)
        MonthStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 18), 2)
        DayStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 15), 2)
        HoursStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 12), 2)
        MinutesStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 9), 2)
        SecondsStr = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(logname, 6), 2)
        If Not (IsNumeric(YearStr) And IsNumeric(MonthStr) _
            And IsNumeric(DayStr) And IsNumeric(MinutesStr) _
            And IsNumeric(SecondsStr)) Then
            Return 0
        End If
        ' Packs the fields into the digits YYYYMMDDhhmmss, so numeric order matches time order.
        ' For example, hour 13, minute 5 and second 9 add 130509.
        getTime = CLng(Val(YearStr) * 10000000000 + _
            Val(MonthStr) * 100000000 + _
            Val(DayStr) * 1000000 + _
            Val(HoursStr) * 10000 + _
            Val(MinutesStr) * 100 + _
            Val(SecondsStr))
    End Function

End Module
