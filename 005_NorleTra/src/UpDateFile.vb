Imports System.IO

''' <summary>
''' Holds an update plan: a list of file entries (ChangeFiles), each with a target path, source
''' path, command and execute mode, plus search paths. The plan is saved to and loaded from XML
''' through XMLOutPut and XMLInput. Path tokens such as %TEMP% are expanded in place, and the module
''' is looked up across the search paths. For the entries whose Group equals NowGroup, it stops
''' running services and processes, deletes files or folders, copies files with an optional backup
''' and MD5 check, and then launches programs or starts services. Each step records its outcome in
''' the entry's WriteStatus, TerminateExe, CopyStatus or Execute field. DestroyApp builds the
''' process snapshot that TerminateApp reads, so termination always works from a fresh list.
''' </summary>
Public Class UpDateFile

    '検索パス一覧
    Const LogNum As Integer = 1 'ログは１つのみ

#Region "UpDateFiles"
    ''' <summary>
    ''' Adds one entry through AddChangeFiles, then records the MD5 of MotoFile so that
    ''' CopyUpDateFiles can compare it against the source file before copying.
    ''' </summary>
    Public Function AddUpdateFiles(ByVal MotoFile As String, ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String)
        Dim lIdx As Integer
        lIdx = AddChangeFiles(CPath, CFile, SPath, Exec, Cmd)
        If MotoFile <> "" Then
            ' GetMD5File returns "" when the file cannot be read. An unreadable MotoFile therefore
            ' leaves MD5 empty, and the later hash comparison is skipped.
            ChangeFiles(lIdx).MD5 = GetMD5File(MotoFile)
        Else
            ChangeFiles(lIdx).MD5 = ""
        End If
        ' The original path is kept even when it is blank, so the serialized entry still shows
        ' where its hash came from.
        ChangeFiles(lIdx).OriginalFilePath = MotoFile
    End Function
    ''' <summary>
    ''' Grows ChangeFiles by one element and fills it in. It returns the new index, which is 0 for
    ''' the first entry because an unallocated array counts as upper bound -1.
    ''' </summary>
    Public Function AddChangeFiles(ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String) As Integer
        Dim lNum As Integer
        Try
            ' UBound throws on an array that is still Nothing, which is the state after
            ' construction, Erase or an empty XML load. The Catch maps that case to -1.
            lNum = UBound(ChangeFiles)
        Catch ex As Exception
            lNum = -1
        End Try
        lNum = lNum + 1
        ReDim Preserve ChangeFiles(lNum)
        ' Every new entry starts in group 0. With NowGroup left at its default of 0, all added
        ' entries are processed by the group-filtered passes.
        ChangeFiles(lNum).Group = 0
        ChangeFiles(lNum).ModuleName = CFile
        ChangeFiles(lNum).ModulePath = CPath
        ChangeFiles(lNum).SourcePath = SPath
        ChangeFiles(lNum).Execute = Exec
        ChangeFiles(lNum).Command = Cmd
        ChangeFiles(lNum).CommandLine = ""
        Return lNum
    End Function
    ''' <summary>
    ''' Scans all entries for the largest Group. It returns -1 when there are no entries, so a
    ''' caller looping groups 0 to the result does nothing on an empty plan.
    ''' </summary>
    Public Function GetMaxGroupNum() As Integer
        '
        '　Groupの最大値を求める
        '
        Dim lUbdFileStatus As Integer
        Dim lLoop As Integer
        Dim lMaxGroup As Integer

        Try
            lUbdFileStatus = UBound(ChangeFiles)
        Catch ex As Exception
            lUbdFileStatus = -1
        End Try
        lMaxGroup = -1
        For lLoop = 0 To lUbdFileStatus
            If lMaxGroup < ChangeFiles(lLoop).Group Then
                lMaxGroup = ChangeFiles(lLoop).Group
            End If
        Next
        Return lMaxGroup
    End Function
    ''' <summary>
    ''' Written by the ChangeFilesIndex setter. The getter does not read it and computes the value
    ''' from the array instead.
    ''' </summary>
    Private lChangeFileIdx As Integer
    ''' <summary>
    ''' Serialized to XML as the core of the update plan. Each element is a typFileStat, and only
    ''' its non-ignored fields are saved.
    ''' </summary>
    Public ChangeFiles() As typFileStat
    ''' <summary>
    ''' Returns the upper bound of ChangeFiles, or -1 when the array is unallocated. Every loop over
    ''' entries uses it as its inclusive upper limit, so an empty plan runs zero iterations.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ChangeFilesIndex() As Integer
        Get
            'UpData用
            Dim IDX As Integer
            Try
                IDX = UBound(ChangeFiles)
            Catch ex As Exception
                IDX = -1
            End Try
            Return IDX

        End Get
        Set(ByVal Value As Integer)
            lChangeFileIdx = Value
        End Set
    End Property
    ''' <summary>
    ''' One update entry. Group selects the pass that processes it. Command is matched
    ''' case-insensitively against COPY, COPYBAK, COPYMYSELF, DELETEFILE, DELETEDIR and SERVICE, and
    ''' Execute picks the launch mode used by ExecuteUpdateFile.
    ''' </summary>
    Structure typFileStat
        Dim Group As Integer
        Dim ModuleName As String        'AddChangeFiles
        Dim ModulePath As String        'AddChangeFiles
        Dim SourcePath As String        'AddChangeFiles
        Dim MD5 As String               'AddChangeFiles
        Dim Execute As Integer          'AddChangeFiles
        Dim Command As String           'AddChangeFiles
        Dim CommandLine As String       'AddChangeFiles
        Dim OriginalFilePath As String  'AddChangeFiles
        ''' <summary>
        ''' These three fields hold runtime results only and are excluded from XML. TerminateExe
        ''' uses 0 for no stop, 1 for stop, and 2 for still running after stopping. CopyStatus uses
        ''' 0 for ok, 1 for source missing, 2 for hash mismatch, 3 for target folder missing, 4 for
        ''' copy failure, 128 for file delete failure and 129 for folder delete failure.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Dim WriteStatus As Integer
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Dim TerminateExe As Integer
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Dim CopyStatus As Integer
    End Structure
#End Region
    ''' <summary>
    ''' XmlSerializer also calls this constructor when deserializing. Every instance, including a
    ''' loaded one, therefore starts with empty module strings and unallocated search and found path
    ''' lists.
    ''' </summary>
    Sub New()
        FileStat.ModuleName = ""
        FileStat.ModulePath = ""
        InitSearchPathList()
        InitFoundPathList()
    End Sub
#Region "for XML"
    ''' <summary>
    ''' Backing store for the class-level ModuleName and ModulePath properties. It reuses the entry
    ''' structure, but only its two name fields are used here.
    ''' </summary>
    Private FileStat As typFileStat
    ''' <summary>
    ''' The setter strips one leading backslash, so values read back from XML are normalized as
    ''' well.
    ''' </summary>
    Public Property ModuleName() As String
        Get
            Return FileStat.ModuleName
        End Get
        Set(ByVal Value As String)
            FileStat.ModuleName = AdjustModuleName(Value)
        End Set
    End Property
    ''' <summary>
    ''' The setter appends a trailing backslash when missing. CheckChangeFileStatus prefixes this
    ''' value onto each entry's path.
    ''' </summary>
    Public Property ModulePath() As String
        Get
            Return FileStat.ModulePath
        End Get
        Set(ByVal Value As String)
            FileStat.ModulePath = AdjustPath(Value)
        End Set
    End Property
#End Region

#Region "Search Path Info"
    Private lLookSearchPathIdx As Integer
    ''' <summary>
    ''' Serialized with the plan. GetModulePath overwrites these entries with their token-expanded
    ''' form.
    ''' </summary>
    Public SearchPath() As String
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property SearchPathIndex() As Integer
        Get
            'UpData用
            Dim IDX As Integer
            Try
                IDX = UBound(SearchPath)
            Catch ex As Exception
                IDX = -1
            End Try
            Return IDX

        End Get
        Set(ByVal Value As Integer)
            lLookSearchPathIdx = Value
        End Set
    End Property
    ''' <summary>
    ''' Erase resets the array to Nothing, so SearchPathIndex reports -1 until the next add.
    ''' </summary>
    Public Function InitSearchPathList()
        lLookSearchPathIdx = -1
        Erase SearchPath
    End Function
    ''' <summary>
    ''' Appends one path and returns its index. For example, on an empty list tIdx goes from -1 to
    ''' 0, the array is resized to one element, and 0 is returned.
    ''' </summary>
    Public Function AddSearchPathList(ByVal EntSearchPath As String) As Integer
        Dim tIdx As Integer
        tIdx = SearchPathIndex
        tIdx += 1
        ReDim Preserve SearchPath(tIdx)
        SearchPath(tIdx) = EntSearchPath
        Return SearchPathIndex
    End Function
#End Region

#Region "Found Path Info"
    Private lLookFoundPathIdx As Integer
    ''' <summary>
    ''' Not serialized. The list is rebuilt at runtime by GetModulePath, and the %FOUNDPATH% token
    ''' uses its first entry.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public FoundPath() As String
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property FoundPathIndex() As Integer
        Get
            'UpData用
            Dim IDX As Integer
            Try
                IDX = UBound(FoundPath)
            Catch ex As Exception
                IDX = -1
            End Try
            Return IDX
        End Get
        Set(ByVal Value As Integer)
            lLookFoundPathIdx = Value
        End Set
    End Property
    ''' <summary>
    ''' Clears the results of earlier GetModulePath calls. GetModulePath itself only appends, so
    ''' paths found before remain until this runs.
    ''' </summary>
    Public Function InitFoundPathList()
        lLookFoundPathIdx = -1
        Erase FoundPath
    End Function
    ''' <summary>
    ''' Same append pattern as AddSearchPathList. It returns the index of the path just added.
    ''' </summary>
    Public Function AddFoundPathList(ByVal EntFoundPath As String) As Integer
        Dim tIdx
        tIdx = FoundPathIndex
        tIdx = tIdx + 1
        ReDim Preserve FoundPath(tIdx)
        FoundPath(tIdx) = EntFoundPath
        Return FoundPathIndex
    End Function
#End Region

#Region "Expand Sub"
    '
    '　パス展開
    '
    Public Function DecodePathParm(ByVal SoStr As String) As String
        '
        '　パス情報をデータに変換する
        '
        Dim lDataStr As String  '変換結果
        Dim lHitEnd As Integer
        Dim lHitSt As Integer
        Dim LoopFlag As Integer
        Dim lDecodeStr As String

        ' Each known token is replaced at its first occurrence in a single pass. A second
        ' occurrence of the same token, or a token produced by a substitution, is left in the
        ' string.
        lDecodeStr = SoStr
        LoopFlag = 1
        While LoopFlag = 1
            LoopFlag = 0
            lDataStr = ""
            'Microsoft Windowsシステムディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%WINDOWS%", lHitSt, lHitEnd) Then
                lDataStr = Environment.GetEnvironmentVariable("windir")
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows 個人用の文書を格納するディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%MYDOCUMENT%", lHitSt, lHitEnd) Then
                lDataStr = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows プログラムファイルディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%PROGRAMFILES%", lHitSt, lHitEnd) Then
                lDataStr = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows Systemディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%SYSTEM%", lHitSt, lHitEnd) Then
                'cハードディスクのシステムディレクトリのフルパスを含む文字列が返る
                lDataStr = Environment.GetFolderPath(Environment.SpecialFolder.System)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows デスクトップディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%DESKTOP%", lHitSt, lHitEnd) Then
                lDataStr = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows スタートメニューディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%STARTMENU%", lHitSt, lHitEnd) Then
                lDataStr = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows 一時テンポラリファイルディレクトリのフルパスを含む文字列
            If InstrEx(lDecodeStr, "%TEMP%", lHitSt, lHitEnd) Then
                lDataStr = System.IO.Path.GetTempPath
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'Microsoft Windows このプログラムインストールディレクトリの指定
            If InstrEx(lDecodeStr, "%APPPATH%", lHitSt, lHitEnd) Then
                lDataStr = klib.GetAppPath()
                ' AdjustPath guarantees a trailing backslash, so "%APPPATH%file.exe" expands to
                ' the application folder followed by the file name.
                lDataStr = AdjustPath(lDataStr)
                lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
            End If
            'FoundPath　にあるパスの1をとる
            If InstrEx(lDecodeStr, "%FOUNDPATH%", lHitSt, lHitEnd) Then
                ' When nothing has been found yet, the token stays in the string unchanged rather
                ' than being replaced with an empty value.
                If FoundPathIndex <> -1 Then
                    lDataStr = FoundPath(0)
                    lDecodeStr = MidEx(lDecodeStr, lHitSt, lHitEnd, lDataStr)
                End If
            End If
        End While
        Return lDecodeStr
    End Function
    ''' <summary>
    ''' Case-insensitive search for an upper-case token. It returns the 1-based start position, or 0
    ''' when absent. On a hit it sets HitSt to the token start and HitEnd to the first character
    ''' after it. On a miss it leaves HitSt and HitEnd untouched.
    ''' </summary>
    Private Function InstrEx(ByVal soStr As String, ByVal prmStr As String, ByRef HitSt As Integer, ByRef HitEnd As Integer) As Integer
        'すべて大文字に変換する
        Dim tNum As Integer
        tNum = 0
        Dim tStr As String
        Try
            tStr = StrConv(soStr, vbUpperCase)
        Catch ex As Exception
            tStr = ""
        End Try
        tNum = InStr(tStr, prmStr)
        If tNum <> 0 Then
            HitSt = tNum
            ' Example: searching "X%TEMP%Y" for "%TEMP%" gives HitSt = 2 and HitEnd = 2 + 6 = 8.
            HitEnd = tNum + Len(prmStr)
            tNum = HitSt
        End If
        Return tNum
    End Function
    ''' <summary>
    ''' Replaces the characters from St up to En - 1 with ChStr. Continuing the example, St = 2 and
    ''' En = 8 keep "X" and "Y", producing "X" &amp; ChStr &amp; "Y".
    ''' </summary>
    Private Function MidEx(ByVal SoStr As String, ByVal St As Integer, ByVal En As Integer, ByVal ChStr As String) As String
        Dim tstr As String
        Dim tRstr As String
        tstr = Mid(SoStr, 1, St - 1)
        tRstr = Mid(SoStr, En, Len(SoStr))
        tstr = tstr & ChStr & tRstr
        Return tstr
    End Function
    ''' <summary>
    ''' Expands tokens in SourceInstallPath and in each entry's ModulePath and SourcePath, across
    ''' all groups. ModuleName is not expanded.
    ''' </summary>
    Public Function ExpandPathParams()
        Dim tChIdx As Integer
        Dim lLoop As Integer
        SourceInstallPath = DecodePathParm(SourceInstallPath)
        tChIdx = ChangeFilesIndex
        For lLoop = 0 To tChIdx
            ChangeFiles(lLoop).ModulePath = DecodePathParm(ChangeFiles(lLoop).ModulePath)
            ChangeFiles(lLoop).SourcePath = DecodePathParm(ChangeFiles(lLoop).SourcePath)
        Next

    End Function
#End Region

#Region "Adjust Sub"
#Region "Inside Sub"
    ''' <summary>
    ''' Expands every search path in place and then checks each one for the class-level ModuleName.
    ''' Each match is appended to FoundPath. The function's own result is 0 in every path through
    ''' this code.
    ''' </summary>
    Public Function GetModulePath(ByVal SMode As Integer) As Integer
        Dim tPath As String
        Dim tidx As Integer
        Dim ufSSIDX As Integer
        Dim tModName As String
        Dim tRes As Integer
        '
        '　ShelExecute用にパス名の成形を行う
        '
        '1 パスが空の場合、初期値を求める
        'trim(path)を行う
        '環境変数は展開する

        '展開済みのパスで、ModuleNameのCheckを行う
        '展開済みのパスにModuleNameが存在しない場合、Actionは行わない

        'インストールするディレクトリにある実行ファイルを求める
        'Current Dir
        '.Exe and EXE and exe
        '.bat and Bat and BAT

        GetModulePath = 0
        'No Fand NG
        ufSSIDX = SearchPathIndex
        ' The stored search paths are replaced by their expanded text, so a later save writes the
        ' expanded form instead of the tokens.
        For tidx = 0 To ufSSIDX
            SearchPath(tidx) = DecodePathParm(SearchPath(tidx))
        Next tidx
        tModName = StrConv(FileStat.ModuleName, vbUpperCase)

        ufSSIDX = SearchPathIndex
        For tidx = 0 To ufSSIDX
            tPath = SearchPath(tidx)
            ' CheckFileExist adds the separator itself, so search paths may be stored with or
            ' without a trailing backslash.
            tRes = CheckFileExist(tPath, ModuleName)
            If tRes Then
                AddFoundPathList(tPath)
            End If
        Next tidx
    End Function

    ''' <summary>
    ''' Ensures exactly one trailing backslash is present so a file name can be concatenated. For
    ''' example, "C:\A" becomes "C:\A\", while "C:\A\" and "" are returned unchanged.
    ''' </summary>
    Public Function AdjustPath(ByVal EntPath As String) As String
        'Add last path sep
        Dim tLast As Integer
        tLast = Len(EntPath)
        If tLast <> 0 Then
            If Mid(EntPath, tLast, 1) <> "\" Then
                EntPath = EntPath + "\"
            End If
        End If
        Return EntPath
    End Function

    ''' <summary>
    ''' Removes only the first character when it is a backslash. For example, "\x.exe" becomes
    ''' "x.exe" and "\\x.exe" becomes "\x.exe".
    ''' </summary>
    Public Function AdjustModuleName(ByVal EntModName As String) As String
        'Del first path sep
        If Len(EntModName) <> 0 Then
            If Mid(EntModName, 1, 1) = "\" Then
                EntModName = Mid(EntModName, 2)
            End If
        End If
        Return EntModName
    End Function
    'return 0 not found
    '       1 rec found
    '       2 dir found
    Public Function CheckFileExist(ByVal CheckPath As String, ByVal CheckFile As String) As Integer
        'CheckPath Last Charctor is " \"
        'CheckFile First Char is "左上のバックスラッシュ
        Dim tDir As String
        Dim RetCode As Integer

        ' Returns 1 when Dir finds a match for the joined path, otherwise 0. With CheckPath "",
        ' AdjustPath leaves it empty, so CheckFile is treated as a complete path.
        RetCode = 0
        CheckPath = AdjustPath(CheckPath)
        CheckFile = AdjustModuleName(CheckFile)
        ' Normal files match as well as read-only, hidden and system ones. Directories are not
        ' included, so "folder\*.*" on a folder that holds no files returns "".
        tDir = Dir(CheckPath & CheckFile, vbReadOnly Or vbHidden Or vbSystem)
        If tDir <> "" Then
            RetCode = 1
        End If
        Return RetCode
    End Function

    'change file status
    'return 0 ok
    '       1 error
    '
    Public Function CheckChangeFileStatus() As Integer
        'シャットダウンするファイルが存在するか？

        'シャットダウンするファイルに書き込み属性があるか？

        '該当するグループが引数に与えられる

        Dim RetCD As Integer = 0
        Dim lChIdx As Integer
        Dim lLoop As Integer
        Dim tChPath As String
        ' For entries in the current group, this normalizes the path and name and stores
        ' CheckWriteStatus's result for the combined class path, entry path and name in
        ' WriteStatus. It returns 0.
        lChIdx = ChangeFilesIndex

        For lLoop = 0 To lChIdx
            If ChangeFiles(lLoop).Group = NowGroup Then
                ' Normalizing in place changes the stored entry, so later passes and a later XML
                ' save see the adjusted values.
                ChangeFiles(lLoop).ModulePath = AdjustPath(ChangeFiles(lLoop).ModulePath)
                ChangeFiles(lLoop).ModuleName = AdjustModuleName(ChangeFiles(lLoop).ModuleName)
                tChPath = ModulePath & ChangeFiles(lLoop).ModulePath & ChangeFiles(lLoop).ModuleName
                ChangeFiles(lLoop).WriteStatus = CheckWriteStatus(tChPath)
            End If
        Next
        Return RetCD
    End Function
    '
    'ファイルに対しての属性指定
    '   PROCESS      CreateProcess = 0
    '   EXECTTE      1             = 1
    '
    Private Function CheckWriteStatus(ByVal CPath As String) As Integer

    End Function
    ''' <summary>
    ''' Stops what must not run during the update, in three passes. First it marks which entries are
    ''' executables to terminate. Then it stops services. Then it terminates matching processes. It
    ''' returns 1 if any process was still running afterwards, else 0.
    ''' </summary>
    Public Function DestroyApp() As Integer
        '
        '　アプリが動作中ならば、アプリを停止する
        '
        Dim lLoop As Integer
        Dim lHit As Integer
        Dim lModName As String
        Dim lFileName As String
        Dim lHIdx As Integer
        Dim lRet As Integer
        Dim lRam As Boolean
        Dim lChk As String
        ActiveProcess = 0
        lHIdx = 0
        ' Refreshes ProInfo, which TerminateApp searches. Without this call the snapshot would be
        ' stale or unallocated.
        lHit = EnumProcess()
        ' Normalization covers all groups, not just NowGroup.
        For lLoop = 0 To ChangeFilesIndex
            ChangeFiles(lLoop).ModulePath = AdjustPath(ChangeFiles(lLoop).ModulePath)
            ChangeFiles(lLoop).ModuleName = AdjustModuleName(ChangeFiles(lLoop).ModuleName)
        Next

        For lLoop = 0 To ChangeFilesIndex
            If ChangeFiles(lLoop).Group = NowGroup Then
                lModName = StrConv(ChangeFiles(lLoop).ModuleName, vbUpperCase)
                ' This is a substring test. For example, "tool.exe" and "setup.exe.config" both
                ' contain ".EXE" and are marked 1, while "readme.txt" is marked 0.
                If InStr(lModName, ".EXE") = 0 Then
                    ChangeFiles(lLoop).TerminateExe = 0 'Terminate Flag
                Else
                    ChangeFiles(lLoop).TerminateExe = 1 'EXE
                End If
                ' Execute mode 2 starts a service later, so its executable is not terminated here.
                If ChangeFiles(lLoop).Execute = 2 AndAlso ChangeFiles(lLoop).TerminateExe = 1 Then
                    'サービス開始の場合は停止しないので
                    ChangeFiles(lLoop).TerminateExe = 0
                End If
                ' The updater's own replacement is handled through MySelfUpdatePath and
                ' MySelfUpdateName, not by terminating it.
                If StrConv(ChangeFiles(lLoop).Command, vbUpperCase) = "COPYMYSELF" Then
                    ChangeFiles(lLoop).TerminateExe = 0
                End If

            End If
        Next
        For lLoop = 0 To ChangeFilesIndex
            If ChangeFiles(lLoop).Group = NowGroup Then
                If StrConv(ChangeFiles(lLoop).Command, vbUpperCase) = "SERVICE" Then
                    lChk = ChangeFiles(lLoop).ModuleName
                    ' Services are asked to stop before the process pass runs. The boolean result
                    ' of SetServiceStatus is not checked here.
                    lRet = Service.SERVICE_CONTROL_STOP
                    lRam = Service.SetServiceStatus(lChk, lRet)
                End If
            End If
        Next

        For lLoop = 0 To ChangeFilesIndex
            If ChangeFiles(lLoop).Group = NowGroup Then
                If ChangeFiles(lLoop).TerminateExe = 1 Then
                    ' TerminateApp compares this string with the full executable path of each
                    ' process, ignoring case. An entry therefore matches only if ModulePath plus
                    ' ModuleName is that exact absolute path.
                    lFileName = ChangeFiles(lLoop).ModulePath & ChangeFiles(lLoop).ModuleName
                    lRet = TerminateApp(lFileName)
                    ' A nonzero result means the process survived every attempt. It is counted in
                    ' ActiveProcess and flagged with TerminateExe = 2.
                    If lRet Then
                        ActiveProcess = ActiveProcess + 1
                        lHIdx = 1
                        ChangeFiles(lLoop).TerminateExe = 2
                    End If
                End If
            End If
        Next
        Return lHIdx
    End Function
    '   return 0 Terminate OK
    '          1 Terminate NG で
    Private Function TerminateApp(ByVal ModPath As String) As Integer
        'Return Error Code
        Dim lLoop As Integer
        Dim LoopIdx As Integer
        Dim TryNum As Integer
        Dim RetryCount As Integer
        Dim lProcessArray() As System.Diagnostics.Process
        Dim UbdProArray As Integer
        Dim lNumTotal As Integer
        Dim ProArrayInt As Integer
        '
        '　TerminateApp
        '
        TerminateApp = 0
        ' ProInfo must already be filled by EnumProcess, because UBound on an unallocated array
        ' would throw here.
        lNumTotal = UBound(ProInfo)
        LoopIdx = 0
        For lLoop = 0 To lNumTotal
            If StrConv(ModPath, vbUpperCase) = StrConv(ProInfo(lLoop).FileName, vbUpperCase) Then
                TryNum = 0
                RetryCount = 5
                ' Each pass asks every matching process to close, waits one second, and decrements
                ' RetryCount from 5. On the third pass, when RetryCount is 3, it kills the
                ' processes instead. The loop stops with 0 once the process id is gone, and stops
                ' with 1 after the fifth pass if the process is still present.
                While TryNum = 0
                    '動作中なら終了する

                    lProcessArray = System.Diagnostics.Process.GetProcessesByName(ProInfo(lLoop).ProcessName).Where(Function(P) P.Id = ProInfo(lLoop).id).ToArray()
                    Try
                        UbdProArray = UBound(lProcessArray)
                    Catch ex As Exception
                        UbdProArray = -1
                        TryNum = 1 'for trrmibate
                        TerminateApp = 0
                    End Try
                    If UbdProArray = -1 Then
                        TerminateApp = 0
                        TryNum = -1
                    Else
                        For ProArrayInt = 0 To UbdProArray
                            If RetryCount = 3 Then
                                '  最終手段 kill'
                                lProcessArray(ProArrayInt).Kill()
                            Else
                                'Normaly'
                                lProcessArray(ProArrayInt).CloseMainWindow()
                            End If
                        Next

                        System.Threading.Thread.Sleep(1000)
                    End If
                    RetryCount = RetryCount - 1 'Add Retry Times'

                    If RetryCount = 0 Then
                        TerminateApp = 1 'error
                        TryNum = -1
                    End If

                End While
            End If


        Next
    End Function
    ''' <summary>
    ''' One snapshot row per running process. FileName holds the full executable path and is the
    ''' field TerminateApp compares against.
    ''' </summary>
    Public Structure typProcessInfo
        Dim id As Integer
        Dim ProcessName As String       'プロセスの実行ファイル名
        Dim ModuleName As String        '実行ファイル
        Dim FileName As String          '実行ファイル名(パス含)

    End Structure
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Private ProInfo() As typProcessInfo
    ''' <summary>
    ''' Counts processes DestroyApp could not terminate. It is reset to 0 at the start of each
    ''' DestroyApp call.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public ActiveProcess As Integer
    '
    '　プロセス一覧を求める
    '
    Public Function EnumProcess() As Integer
        ' Rebuilds ProInfo from the current process list and returns its upper bound, which is -1
        ' when no processes are returned.
        Dim Myprocess() As System.Diagnostics.Process
        Dim lUbd As Integer
        Dim lLoop As Integer
        Dim tModName As String
        Myprocess = System.Diagnostics.Process.GetProcesses()
        ReDim ProInfo(0)
        ProInfo(0).FileName = ""
        ProInfo(0).id = 0
        ProInfo(0).ModuleName = ""
        Try
            lUbd = UBound(Myprocess)
        Catch ex As Exception
            lUbd = -1
        End Try
        tModName = ""
        For lLoop = 0 To lUbd
            ReDim Preserve ProInfo(lLoop)
            ProInfo(lLoop).id = Myprocess(lLoop).Id
            Try
                ProInfo(lLoop).ProcessName = Myprocess(lLoop).ProcessName
            Catch ex As Exception
                ProInfo(lLoop).ProcessName = ""
            End Try
            Try
                ' Reading MainModule can throw, for example when access to another process is
                ' denied. Such rows get empty names, so TerminateApp never matches them.
                tModName = Myprocess(lLoop).MainModule.ModuleName
                'MainModuleには実行ファイルのベースネームが含まれます。
            Catch ex As Exception
                tModName = ""
            End Try
            ProInfo(lLoop).ModuleName = tModName
            Try
                tModName = Myprocess(lLoop).MainModule.FileName
            Catch ex As Exception
                tModName = ""
            End Try
            ProInfo(lLoop).FileName = tModName
        Next
        Return lUbd

        'プロセス一覧を取得する（実行ファイル名付き）

    End Function
#End Region

    'Return Value       0 Sucess
    '                   1 Error
    Public Function DeleteUpDateFiles() As Integer
        '
        '　コピーすべきファイルを求める
        '
        Dim lErrCD As Integer
        ' Handles DELETEFILE and DELETEDIR for the current group. It returns 1 if any deletion
        ' threw and records 128 or 129 in that entry's CopyStatus.
        Dim lUbdChangeFiles As Integer
        Dim lModuleName As String
        Dim l As Integer
        Dim lMode As String
        Dim lsCmd As String
        lErrCD = 0
        lUbdChangeFiles = ChangeFilesIndex
        lsCmd = ""
        For l = 0 To lUbdChangeFiles
            If ChangeFiles(l).Group = NowGroup Then
                ' No separator is added here, so ModulePath must already end with a backslash, as
                ' DestroyApp and CheckChangeFileStatus leave it.
                lModuleName = ChangeFiles(l).ModulePath + ChangeFiles(l).ModuleName
                lsCmd = lsCmd + lModuleName + vbNewLine
                ChangeFiles(l).CopyStatus = 0
                lMode = StrConv(Trim(ChangeFiles(l).Command), vbUpperCase)
                Select Case lMode
                    Case "DELETEFILE"

                        Try
                            ' File.Delete does not throw for a file that is already absent, so a
                            ' missing file is not counted as an error.
                            System.IO.File.Delete(lModuleName)
                        Catch ex As Exception
                            ChangeFiles(l).CopyStatus = 128
                            lErrCD = 1
                        End Try
                    Case "DELETEDIR"

                        Try
                            ' Directory.Delete without the recursive flag throws on a non-empty
                            ' folder, which is recorded as status 129.
                            System.IO.Directory.Delete(ChangeFiles(l).ModulePath)
                        Catch ex As Exception
                            ChangeFiles(l).CopyStatus = 129
                            lErrCD = 1
                        End Try
                End Select
            End If
        Next
        Return lErrCD
    End Function
    ''' <summary>
    ''' Copies source files into place for COPY and COPYBAK entries in the current group. Each entry
    ''' goes through source existence and MD5 checks, target folder creation, an optional .BAK of
    ''' the old file, and an overwrite that preserves the Hidden attribute. The source is deleted
    ''' after success. It returns 1 if any entry ended with a nonzero CopyStatus.
    ''' </summary>
    Public Function CopyUpDateFiles() As Integer
        '
        '　コピーすべきファイルを求める
        '
        Dim lErrCD As Integer
        Dim lUbdChangeFiles As Integer
        Dim l As Integer
        Dim lModuleName As String
        Dim lSource As String
        Dim lMode As String
        Dim lIRet As Integer
        Dim lsSourceCd As Integer
        Dim lsCmd As String
        Dim lGrp As Integer
        Dim lSInstallPath As String
        lErrCD = 0
        lSInstallPath = SourceInstallPath
        If lSInstallPath = "" Then
            ' With no configured source root, sources are read relative to the system temp folder.
            lSInstallPath = System.IO.Path.GetTempPath
        End If
        lSInstallPath = AdjustPath(lSInstallPath)
        ModulePath = AdjustPath(ModulePath)
        lUbdChangeFiles = ChangeFilesIndex
        lsCmd = ""
        For l = 0 To lUbdChangeFiles
            If ChangeFiles(l).Group = NowGroup Then
                lMode = StrConv(Trim(ChangeFiles(l).Command), vbUpperCase)
                lsSourceCd = 0
                Select Case lMode
                    Case "COPY"
                        lsSourceCd = 1
                    Case "COPYBAK"
                        lsSourceCd = 2
                    ' COPYMYSELF is not copied here. Only its source path and name are recorded,
                    ' and lsSourceCd stays 0.
                    Case "COPYMYSELF"
                        MySelfUpdatePath = lSInstallPath & ChangeFiles(l).SourcePath
                        MySelfUpdateName = ChangeFiles(l).ModuleName
                End Select

                ChangeFiles(l).CopyStatus = 0
                If lsSourceCd Then
                    ChangeFiles(l).SourcePath = AdjustPath(ChangeFiles(l).SourcePath)
                    ChangeFiles(l).ModulePath = AdjustPath(ChangeFiles(l).ModulePath)
                    lSource = lSInstallPath & ChangeFiles(l).SourcePath & ChangeFiles(l).ModuleName
                    lModuleName = ChangeFiles(l).ModulePath + ChangeFiles(l).ModuleName
                    lsCmd = lsCmd & lSource & "->" & lModuleName & vbNewLine
                    '存在チェック
                    'つぎに、MD5をチェックする
                    If CheckFileExist("", lSource) = 0 Then
                        ChangeFiles(l).CopyStatus = 1
                        lErrCD = 1
                    Else
                        ' An empty recorded hash disables the check. An unreadable source hashes
                        ' to "" and so fails the comparison whenever a hash was recorded.
                        If ChangeFiles(l).MD5 <> "" Then
                            If ChangeFiles(l).MD5 <> GetMD5File(lSource) Then
                                ChangeFiles(l).CopyStatus = 2
                                lErrCD = 1
                            End If
                        End If
                    End If
                    ' A folder with no visible match, whether missing or holding no files,
                    ' triggers CreateDirectory. Status is set to 3 first and restored only if
                    ' creation succeeds. For example, a status of 0 with error 0 returns to 0 and
                    ' 0, while a failed create leaves 3 and error 1.
                    If CheckFileExist(ChangeFiles(l).ModulePath, "*.*") = 0 Then
                        lGrp = ChangeFiles(l).CopyStatus
                        lIRet = lErrCD
                        ChangeFiles(l).CopyStatus = 3
                        lErrCD = 1
                        Try
                            System.IO.Directory.CreateDirectory(ChangeFiles(l).ModulePath)
                            ChangeFiles(l).CopyStatus = lGrp
                            lErrCD = lIRet
                        Catch ex As Exception

                        End Try

                    End If
                    If ChangeFiles(l).CopyStatus = 0 Then
                        If lsSourceCd = 2 Then
                            'copy bak
                            Try
                                Dim lAttributeRestore As Boolean
                                lAttributeRestore = False
                                ' Xor toggles only bits already known to be set, so this clears
                                ' ReadOnly and Hidden on the old backup. Only Hidden is put back
                                ' afterwards.
                                If System.IO.File.Exists(lModuleName & ".BAK") Then
                                    If CInt(System.IO.File.GetAttributes(lModuleName & ".BAK")) And FileAttributes.ReadOnly Then
                                        System.IO.File.SetAttributes(lModuleName & ".BAK", System.IO.File.GetAttributes(lModuleName & ".BAK") Xor FileAttributes.ReadOnly)
                                    End If
                                    If CInt(System.IO.File.GetAttributes(lModuleName & ".BAK")) And FileAttributes.Hidden Then
                                        System.IO.File.SetAttributes(lModuleName & ".BAK", System.IO.File.GetAttributes(lModuleName & ".BAK") Xor FileAttributes.Hidden)
                                        lAttributeRestore = True
                                    End If
                                End If
                                ' When the target does not exist yet, no backup is made and this
                                ' is not an error.
                                If System.IO.File.Exists(lModuleName) Then System.IO.File.Copy(lModuleName, lModuleName & ".BAK", True)
                                If lAttributeRestore = True Then
                                    System.IO.File.SetAttributes(lModuleName & ".BAK", System.IO.File.GetAttributes(lModuleName & ".BAK") Or FileAttributes.Hidden)
                                End If
                            Catch ex As Exception
                                'koko File Copy failed with attribute'
                                ChangeFiles(l).CopyStatus = 4
                                lErrCD = 1
                            End Try

                        End If
                    End If
                    'バックアップに失敗したら上書きしない
                    If ChangeFiles(l).CopyStatus = 0 Then
                        '属性の反転
                        Dim lModAttributeRestore As Boolean
                        lModAttributeRestore = False
                        Try
                            If System.IO.File.Exists(lModuleName) Then
                                ' ReadOnly and Hidden are cleared so File.Copy can overwrite the
                                ' target. Only Hidden is restored after the copy.
                                If CInt(System.IO.File.GetAttributes(lModuleName)) And FileAttributes.ReadOnly Then
                                    System.IO.File.SetAttributes(lModuleName, System.IO.File.GetAttributes(lModuleName) Xor FileAttributes.ReadOnly)
                                End If
                                If CInt(System.IO.File.GetAttributes(lModuleName)) And FileAttributes.Hidden Then
                                    System.IO.File.SetAttributes(lModuleName, System.IO.File.GetAttributes(lModuleName) Xor FileAttributes.Hidden)
                                    lModAttributeRestore = True
                                End If
                            End If
                        Catch ex As Exception
                            'koko File Copy failed with attribute'
                            ChangeFiles(l).CopyStatus = 4
                            lErrCD = 1

                        End Try
                        Try
                            ' The copy is still attempted when the attribute step above set status
                            ' 4. In that case the source is kept, because the delete below
                            ' requires status 0.
                            System.IO.File.Copy(lSource, lModuleName, True)
                            If lModAttributeRestore = True Then
                                System.IO.File.SetAttributes(lModuleName, System.IO.File.GetAttributes(lModuleName) Or FileAttributes.Hidden)
                            End If


                        Catch ex As Exception
                            'koko File Copy failed with attribute'
                            ChangeFiles(l).CopyStatus = 4
                            lErrCD = 1

                        End Try
                        ' Deleting the source only after a clean copy turns the copy into a move.
                        ' A failed entry keeps its source for a later retry.
                        Try
                            'コピーに失敗したら元ファイルを残す
                            If ChangeFiles(l).CopyStatus = 0 Then System.IO.File.Delete(lSource)
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End If

        Next
        Return lErrCD
    End Function
    'Return Value 0             Sucess
    '             Exec Imidiate 1
    '             Exec Shutdown 2
    Public Function ExecuteUpdateFile() As Integer
        Dim lCmdLine As String
        Dim lUbdChangeFiles As Integer
        Dim loopIdx As Integer
        Dim lModuleName As String
        Dim lMode As Integer
        Dim lRet As Integer

        ' Launches or starts each current-group entry according to Execute. Mode 0 does nothing, 1
        ' runs without waiting, 2 starts a SERVICE entry, and 3 runs and waits. It returns 1 if
        ' any launch failed and sets that entry's Execute to 999, which no later call acts on.
        ExecuteUpdateFile = 0
        lUbdChangeFiles = ChangeFilesIndex
        For loopIdx = 0 To lUbdChangeFiles
            If ChangeFiles(loopIdx).Group = NowGroup Then
                Select Case ChangeFiles(loopIdx).Execute

                    Case 0
                    Case 1
                        lModuleName = ChangeFiles(loopIdx).ModulePath & ChangeFiles(loopIdx).ModuleName
                        lCmdLine = ChangeFiles(loopIdx).CommandLine
                        lMode = 5
                        lRet = 0
                        Try
                            ' The path and CommandLine are each quoted. For example, C:\A\b.exe
                            ' with an empty CommandLine runs as "C:\A\b.exe" "" and passes the
                            ' whole command line as a single argument.
                            Shell("""" & lModuleName & """ """ & lCmdLine & """", AppWinStyle.MinimizedFocus)
                        Catch ex As Exception
                            lRet = 1
                        End Try
                        ' Waits half a second after each immediate launch before moving to the
                        ' next entry.
                        System.Threading.Thread.Sleep(500)
                        If lRet = 1 Then
                            ExecuteUpdateFile = 1
                            ChangeFiles(loopIdx).Execute = 999
                        End If
                    Case 2
                        ' Mode 2 acts only when Command is SERVICE. Other commands with mode 2 are
                        ' skipped without error.
                        If StrConv(ChangeFiles(loopIdx).Command, vbUpperCase) = "SERVICE" Then
                            Dim lchk As String
                            Dim lrom As Boolean
                            lchk = ChangeFiles(loopIdx).ModuleName
                            lRet = Service.SERVICE_START
                            lrom = Service.SetServiceStatus(lchk, lRet)
                            If lrom = False Then
                                ExecuteUpdateFile = 1
                                ChangeFiles(loopIdx).Execute = 999
                            End If
                        End If

                    Case 3
                        lModuleName = ChangeFiles(loopIdx).ModulePath & ChangeFiles(loopIdx).ModuleName
                        lCmdLine = ChangeFiles(loopIdx).CommandLine
                        lRet = 0
                        Try
                            ' Waits for the program to exit, for at most 600000 ms (10 minutes). A
                            ' timeout does not raise an exception here, so it is not recorded as a
                            ' failure.
                            Shell("""" & lModuleName & """ """ & lCmdLine & """", AppWinStyle.MinimizedFocus, True, 600000) 'Waitn 10min
                        Catch ex As Exception
                            lRet = 1
                        End Try

                        If lRet = 1 Then
                            ExecuteUpdateFile = 1
                            ChangeFiles(loopIdx).Execute = 999
                        End If

                End Select

            End If

        Next
    End Function
    ''' <summary>
    ''' SourceInstallPath and DefaultInstallPath are saved with the plan. SourceInstallPath is
    ''' token-expanded by ExpandPathParams and used as the source root by CopyUpDateFiles.
    ''' </summary>
    Public SourceInstallPath As String
    Public DefaultInstallPath As String
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public MySelfUpdatePath As String
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public MySelfUpdateName As String
    ''' <summary>
    ''' Selects which entries each pass acts on. It is not serialized, so a loaded plan starts at
    ''' group 0.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public NowGroup As Integer
    ''' <summary>
    ''' Reads the whole file into memory and returns its MD5 as lowercase hex, two characters per
    ''' byte. It returns "" if the file cannot be opened or read. A zero-length file gives a
    ''' zero-length buffer, which is still hashed.
    ''' </summary>
    Public Function GetMD5File(ByVal FileName As String) As String
        Dim fs As System.IO.FileStream
        Dim data() As Byte
        Try
            fs = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ReDim data(fs.Length - 1)
            fs.Read(data, 0, data.Length)
            fs.Close()
        Catch ex As Exception
            Return ""
        End Try
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim result() As Byte = md5.ComputeHash(data)
        Dim fileMD5 As New System.Text.StringBuilder()
        Dim b As Byte
        For Each b In result
            fileMD5.Append(b.ToString("x2"))
        Next
        Return fileMD5.ToString()


    End Function
    ''' <summary>
    ''' Serializes cls, not necessarily this instance, and overwrites FileName if it exists. Only
    ''' public members without XmlIgnore are written, including ChangeFiles, ModuleName, ModulePath,
    ''' SearchPath and the two install paths.
    ''' </summary>
    Public Function XMLOutPut(ByVal cls As UpDateFile, ByVal FileName As String)

        Dim xSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim Filestream As System.IO.FileStream = New System.IO.FileStream(FileName, System.IO.FileMode.Create)

        xSerializer.Serialize(Filestream, cls)

        Filestream.Close()

    End Function
    ''' <summary>
    ''' Returns 0 on success, 1 if the file cannot be opened, and 2 if parsing fails. cls is
    ''' replaced only on success.
    ''' </summary>
    Public Function XMLInput(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        '
        ' return 0 ok
        '        1 file not found
        '        2 cannot deserializer
        '
        'Create a new xmlSerializer.
        Dim errmsg As Integer
        Dim xSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))

        'Creatr new fileAddress.
        Dim Filestream As System.IO.FileStream
        errmsg = 0
        Try
            Filestream = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            errmsg = 1
            Return errmsg
        End Try

        Try
            Dim lSettings As New System.Xml.XmlReaderSettings()
            ' DTDs are refused and no external resolver is used, so the document cannot pull in
            ' outside entities.
            lSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            lSettings.XmlResolver = Nothing
            Dim lReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(Filestream, lSettings)
            ' Deserialization runs the constructor and the ModuleName and ModulePath setters, so
            ' loaded values pass through AdjustModuleName and AdjustPath.
            cls = CType(xSerializer.Deserialize(lReader), UpDateFile)
            lReader.Close()
        Catch ex As Exception
            errmsg = 2
        End Try
        Filestream.Close()
        Return errmsg
    End Function
    ''' <summary>
    ''' An in-memory log that only grows. It is excluded from XML, so it exists only for the current
    ''' run.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Execute_Update_Log As String

    ''' <summary>
    ''' Appends msg followed by a newline to the run log.
    ''' </summary>
    Sub WriteLog_EU(ByVal msg)
        Execute_Update_Log = Execute_Update_Log & msg & vbNewLine
    End Sub
#End Region

End Class
