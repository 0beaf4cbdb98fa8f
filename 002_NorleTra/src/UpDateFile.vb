Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one update job: the ChangeFiles list of files to stop, delete, copy or run, the search
''' paths and the paths found by a search. Public members not marked XmlIgnore are what XMLOutPut
''' and XMLInput write and read. The XmlIgnore members hold per-run state. Most steps act only on
''' entries whose Group equals NowGroup.
''' </summary>
Public Class UpDateFile
    ''' <summary>
    ''' One entry per file to change. Every field except the three XmlIgnore ones is written to and
    ''' read from the job XML.
    ''' </summary>
    Structure typFileStat
        Public Group As Integer
        Public ModuleName As String
        Public ModulePath As String
        Public SourcePath As String
        Public MD5 As String
        ''' <summary>
        ''' ExecuteUpdateFile reads this value: 0 does nothing, 1 starts the file without waiting, 2
        ''' starts a service when Command is SERVICE, and 3 starts the file and waits. After a
        ''' failed start the field is overwritten with 999.
        ''' </summary>
        Public Execute As Integer           '<>0:do Shell
        ''' <summary>
        ''' Compared in upper case with COPY, COPYBAK, COPYMYSELF, DELETEFILE, DELETEDIR and
        ''' SERVICE. The copy and delete steps trim it first; DestroyApp and ExecuteUpdateFile do
        ''' not.
        ''' </summary>
        Public Command As String
        Public CommandLine As String        'シェルコマンドライン
        ''' <summary>
        ''' AddUpdateFiles sets this to the file whose MD5 it stored as the expected checksum.
        ''' </summary>
        Public OriginalFilePath As String   'The path where the file is origically stored.

        '' parameters discarded when output XML
        <Xml.Serialization.XmlIgnore()> Public WriteStatus As Integer   '0:ok 1:write error 8:read only error 9:file not found error
        ''' <summary>
        ''' DestroyApp sets this to 1 for an .EXE entry it will try to end. It sets 0 when the entry
        ''' has Execute 2 or the COPYMYSELF command. It becomes 2 when TerminateApp reports a
        ''' nonzero result.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public TerminateExe As Integer  '使用中文書の強制終了   0:initial 1:doit 2:termineted
        <Xml.Serialization.XmlIgnore()> Public CopyStatus As Integer    'ファイル copy,backup status 0:no error 128,129:fileDelete,DirDelete error
    End Structure

    ''' <summary>
    ''' The codes that CopyUpDateFiles and DeleteUpDateFiles leave in typFileStat.CopyStatus.
    ''' </summary>
    Public Enum CopyStatusEnum
        StatusNull = 0              'no error
        StatusFileNotFound = 1      'the copy source was not transferred
        CheckSumError = 2           'MD5 does not match
        MakeDirectoryError = 3      'the destination folder cannot be made
        ErrorFile = 4               'the file is in use or write-protected
        ''' <summary>
        ''' 128 and 129 come from DeleteUpDateFiles. CopyUpDateFiles writes the codes 1 to 4 as
        ''' plain numbers.
        ''' </summary>
        StatusFileDeleteError = 128
        StatusDirDeleteError = 129
    End Enum

    ''' <summary>
    ''' One row of the process snapshot that EnumProcess takes. FileName is the full path of the
    ''' main module, or "" when it could not be read.
    ''' </summary>
    Structure typProcessInfo
        Public id As Integer
        Public ProcessName As String
        Public ModuleName As String
        Public FileName As String
    End Structure


    Const LogNum As Integer = 1

    ''' <summary>
    ''' Filled by EnumProcess and scanned by TerminateApp, so EnumProcess must run before
    ''' TerminateApp, or UBound throws on Nothing.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Private ProInfo() As typProcessInfo
    ''' <summary>
    ''' Counts the entries in NowGroup for which TerminateApp returned nonzero during the last
    ''' DestroyApp.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public ActiveProcess As Integer

    ''' <summary>
    ''' State behind the ModuleName and ModulePath properties. GetModulePath looks for this
    ''' ModuleName in each search path.
    ''' </summary>
    Private FileStat As typFileStat                                         '現在処理中ファイルの状態

    Private lLookSearchPathIdx As Integer
    ''' <summary>
    ''' Entries may hold %...% tokens. GetModulePath replaces each entry with its expanded form in
    ''' place.
    ''' </summary>
    Public SearchPath() As String                                           'Look for these paths. SearchPath(0)=MachineID

    Private lLookFoundPathIdx As Integer
    ''' <summary>
    ''' Search paths in which GetModulePath found ModuleName, in SearchPath order. Entry 0 is the
    ''' value that replaces %FOUNDPATH%.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public FoundPath() As String                                      '検索中に発見したパス

    Private lChangeFileIdx As Integer
    ''' <summary>
    ''' Nothing until the first AddChangeFiles. Loops run to ChangeFilesIndex, which is -1 when the
    ''' list is empty, so they do nothing on an empty list.
    ''' </summary>
    Public ChangeFiles() As typFileStat                                     '交換するファイル一覧

    ''' <summary>
    ''' CopyUpDateFiles puts this before each entry's SourcePath to build the source file path.
    ''' </summary>
    Public SourceInstallPath As String                                      '更新プログラムリソースインストールパス。空白="%temp%"
    Public DefaultInstallPath As String                                     'インストール前に検索したパスが全滅の場合に使用するインストールパス。空白=インストール処理中止

    '自分自身をバージョンアップする場合それを記録
    <Xml.Serialization.XmlIgnore()> Public MySelfUpdatePath As String
    <Xml.Serialization.XmlIgnore()> Public MySelfUpdateName As String
    ''' <summary>
    ''' Every step that acts on files compares each entry's Group with this value. AddChangeFiles
    ''' always creates entries in group 0.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public NowGroup As Integer                                          'コピーするファイルのグループ
    <Xml.Serialization.XmlIgnore()> Public Execute_Update_Log As String                                 '実行結果ログ

    ''' <summary>
    ''' Adds an entry and stores the MD5 of MotoFile as the checksum that CopyUpDateFiles expects
    ''' from the source file. An empty MotoFile, or one GetMD5File cannot read, leaves MD5 as "",
    ''' and the checksum check is then skipped.
    ''' </summary>
    Public Function AddUpdateFiles(ByVal MotoFile As String, ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String)
        Dim i As Integer

        i = AddChangeFiles(CPath, CFile, SPath, Exec, Cmd)

        If MotoFile <> "" Then
            ChangeFiles(i).MD5 = GetMD5File(MotoFile)
        Else
            ChangeFiles(i).MD5 = ""
        End If
        ChangeFiles(i).OriginalFilePath = MotoFile

    End Function

    ''' <summary>
    ''' Grows ChangeFiles by one slot with ReDim Preserve and returns the new index. UBound throws
    ''' while the array is Nothing, so the Catch turns the first call into index -1 + 1 = 0.
    ''' CommandLine starts as "", so callers set it after the call.
    ''' </summary>
    Public Function AddChangeFiles(ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String) As Integer

        Dim i As Integer

        Try
            i = UBound(ChangeFiles)
        Catch ex As Exception
            i = -1
        End Try

        i = i + 1
        ReDim Preserve ChangeFiles(i)

        ChangeFiles(i).Group = 0
        ChangeFiles(i).ModuleName = CFile
        ChangeFiles(i).ModulePath = CPath
        ChangeFiles(i).SourcePath = SPath
        ChangeFiles(i).Execute = Exec
        ChangeFiles(i).Command = Cmd
        ChangeFiles(i).CommandLine = ""

        Return (i)

    End Function



    ''' <summary>
    ''' Returns the largest Group value, or -1 when the list is empty. For groups 0, 2, 1 the result
    ''' is 2.
    ''' </summary>
    Public Function GetMaxGroupNum() As Integer
        Dim i, mx As Integer

        Try
            i = UBound(ChangeFiles)
        Catch ex As Exception
            i = -1
        End Try

        mx = -1
        For t As Integer = 0 To i
            If mx < ChangeFiles(t).Group Then mx = ChangeFiles(t).Group
        Next
        Return (mx)

    End Function
    ''' <summary>
    ''' Get returns the last valid index, or -1 when ChangeFiles is Nothing. Set only stores
    ''' lChangeFileIdx; it does not resize the list or change what Get returns.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Property ChangeFilesIndex() As Integer
        Get
            Dim i As Integer
            Try
                i = UBound(ChangeFiles)
            Catch ex As Exception
                i = -1
            End Try

            Return (i)
        End Get
        Set(value As Integer)
            lChangeFileIdx = value
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to create the object. Both path lists
    ''' start as Nothing, so their index properties return -1.
    ''' </summary>
    Sub New()
        FileStat.ModuleName = ""
        FileStat.ModulePath = ""
        InitSearchPathList()
        InitFoundPathList()
    End Sub

    Property ModuleName() As String
        Get
            Return FileStat.ModuleName
        End Get
        Set(ByVal Value As String)
            ' Strips a leading "\" so the name can be appended to a path that AdjustPath has ended
            ' with "\".
            FileStat.ModuleName = AdjustModuleName(Value)
        End Set
    End Property

    Property ModulePath() As String
        Get
            Return FileStat.ModulePath
        End Get
        Set(ByVal Value As String)
            ' Stored with a trailing "\" added by AdjustPath.
            FileStat.ModulePath = AdjustPath(Value)
        End Set
    End Property

    'Find Path Number
    <Xml.Serialization.XmlIgnore()> Property SearchPathIndex() As Integer
        Get
            Try
                ' UBound throws while SearchPath is Nothing; the Catch maps that to -1, meaning an
                ' empty list.
                Return UBound(SearchPath)
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' The value goes into lLookSearchPathIdx only; the getter still reports the array
            ' bound.
            lLookSearchPathIdx = Value
        End Set
    End Property

    'File Found Path Number
    <Xml.Serialization.XmlIgnore()> Property FoundPathIndex() As Integer
        Get
            Try
                Return UBound(FoundPath)
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            lLookFoundPathIdx = Value
        End Set
    End Property

    'Construct Path
    Function InitSearchPathList()
        lLookSearchPathIdx = -1
        ' Setting the array to Nothing makes SearchPathIndex return -1, so the next
        ' AddSearchPathList writes slot 0.
        SearchPath = Nothing
    End Function
    ''' <summary>
    ''' Appends one entry and returns the new last index. On an empty list the first call returns 0.
    ''' </summary>
    Function AddSearchPathList(ByVal EntSearchPath As String) As Integer
        Dim i As Integer
        i = SearchPathIndex + 1

        ReDim Preserve SearchPath(i)
        SearchPath(i) = EntSearchPath
        Return SearchPathIndex
    End Function

    'Construct Path
    Function InitFoundPathList()
        lLookFoundPathIdx = -1
        FoundPath = Nothing
    End Function
    ''' <summary>
    ''' Same pattern as AddSearchPathList: FoundPathIndex -1 on an empty list makes the first entry
    ''' land at index 0.
    ''' </summary>
    Function AddFoundPathList(ByVal EntFoundPath As String) As Integer
        Dim i
        i = FoundPathIndex + 1

        ReDim Preserve FoundPath(i)
        FoundPath(i) = EntFoundPath
        Return FoundPathIndex
    End Function

    '文字列中のパラメータを解釈する
    Function DecodePathParm(ByVal SoStr As String) As String
        Dim go As Integer           '繰り返し数
        Dim St, En As Integer       '発見The文字列

        Dim RStr As String          '置き換え文字列
        Dim RStrG As String

        RStrG = SoStr
        go = 1
        While (go = 1)
            go = 0
            ''WINDOWSディレクトリ
            If InstrEx(RStrG, "%WINDOWS%", St, En) = 0 Then
            Else
                ' Uses the windir environment value as it stands, with no "\" added, unlike
                ' %APPPATH%.
                RStr = Environment.GetEnvironmentVariable("windir")
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''My Document Foloder
            If InstrEx(RStrG, "%MYDOCUMENT%", St, En) = 0 Then
            Else
                RStr = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''Program Files Folder
            If InstrEx(RStrG, "%PROGRAMFILES%", St, En) = 0 Then
            Else
                RStr = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''SYSTEM Folder
            If InstrEx(RStrG, "%SYSTEM%", St, En) = 0 Then
            Else
                RStr = Environment.GetFolderPath(Environment.SpecialFolder.System)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''DESKTOP Folder
            If InstrEx(RStrG, "%DESKTOP%", St, En) = 0 Then
            Else
                RStr = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''STARTMENU Folder
            If InstrEx(RStrG, "%STARTMENU%", St, En) = 0 Then
            Else
                RStr = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''TEMP Folder
            If InstrEx(RStrG, "%TEMP%", St, En) = 0 Then
            Else
                RStr = IO.Path.GetTempPath
                RStrG = MidEx(RStrG, St, En, RStr)

            End If

            ''APP Folder
            If InstrEx(RStrG, "%APPPATH%", St, En) = 0 Then
            Else
                RStr = klib.GetAppPath
                ' The application path gets a trailing "\", so "%APPPATH%x.exe" becomes a full
                ' file path.
                RStr = AdjustPath(RStr)
                RStrG = MidEx(RStrG, St, En, RStr)
            End If

            ''FOUNDPATH Verbose
            If InstrEx(RStrG, "%FOUNDPATH%", St, En) <> 0 Then

                ' With no found paths, %FOUNDPATH% stays in the string unchanged. GetModulePath
                ' has to run first for this token to resolve.
                If FoundPathIndex <> -1 Then
                    RStr = FoundPath(0)
                    RStrG = MidEx(RStrG, St, En, RStr)

                End If

            End If

        End While
        DecodePathParm = RStrG

    End Function

    '文字列検索。発見した位置を返しHitStとHitEndに文字列インデックスを入れる
    Private Function InstrEx(ByVal soStr As String, ByVal prmStr As String, ByRef HitSt As Integer, ByRef HitEnd As Integer) As Integer
        Dim uStr As String

        Try
            uStr = StrConv(soStr, VbStrConv.Uppercase)
        Catch ex As Exception
            ' When the upper-casing throws, for example on Nothing, the search runs on "" and
            ' returns 0.
            uStr = ""
        End Try

        InstrEx = InStr(uStr, prmStr)
        If InstrEx <> 0 Then
            HitSt = InstrEx
            HitEnd = InstrEx + Len(prmStr)
        End If
    End Function

    '文字置換
    Private Function MidEx(ByVal SoStr As String, ByVal St As Integer, ByVal En As Integer, ByVal ChStr As String) As String
        Dim St_2Left As String          'Left Str
        Dim En_2Right As String         'Right Str

        St_2Left = Mid(SoStr, 1, St - 1)
        En_2Right = Mid(SoStr, En, Len(SoStr))
        MidEx = St_2Left + ChStr + En_2Right

    End Function

    '置き換えパスパラメータを値で置き換える
    Function ExpandPathParams()
        SourceInstallPath = DecodePathParm(SourceInstallPath)

        For i As Integer = 0 To ChangeFilesIndex
            ChangeFiles(i).ModulePath = DecodePathParm(ChangeFiles(i).ModulePath)
            ChangeFiles(i).SourcePath = DecodePathParm(ChangeFiles(i).SourcePath)
        Next
    End Function

    'パス検索
    Function GetModulePath(ByVal SMode As Integer) As Integer
        Dim ret As Integer
        Dim ulm As String       'エントリモジュール名。検索用にすべて大文字化
        Dim i As Integer

        ret = 0
        For i = 0 To SearchPathIndex
            SearchPath(i) = DecodePathParm(SearchPath(i))
        Next
        ulm = StrConv(FileStat.ModuleName, VbStrConv.Uppercase)
        For i = 0 To SearchPathIndex
            Dim Path As String

            Path = SearchPath(i)
            If CheckFileExist(Path, ModuleName) = 0 Then

            Else
                AddFoundPathList(Path)
            End If
        Next
        Return (ret)

    End Function

    'パスに\が付いてなければ付加して制限する
    Function AdjustPath(ByVal EntPath As String) As String

        Dim i As Integer
        i = Len(EntPath)
        If i = 0 Then Return EntPath
        If Mid(EntPath, i, 1) <> "\" Then
            EntPath = EntPath + "\"
        End If
        Return EntPath
    End Function

    'モジュール名から必要のない先頭の\を取り除く
    Function AdjustModuleName(ByVal EntModName As String) As String
        If Len(EntModName) = 0 Then
        Else
            If Mid(EntModName, 1, 1) = "\" Then
                EntModName = Mid(EntModName, 2)
            End If
        End If
        Return EntModName
    End Function

    'ファイルの存在をチェック。存在した場合１を返す
    Private Function CheckFileExist(ByVal CheckPath As String, ByVal CheckFile As String) As Integer
        Dim ret As Integer
        ret = 0
        CheckPath = AdjustPath(CheckPath)
        CheckFile = AdjustModuleName(CheckFile)

        If Dir(CheckPath + CheckFile, FileAttribute.Hidden + FileAttribute.Normal + FileAttribute.ReadOnly + FileAttribute.System) = "" Then
        Else
            ret = 1
        End If
        CheckFileExist = ret
    End Function
    ''操作ファイルのステータスチェック
    ''書き込み時に必ず呼ばなければならない
    Function CheckChangeFileStatus() As Integer
        Dim ret As Integer

        ret = 0
        For i As Integer = 0 To ChangeFilesIndex
            If ChangeFiles(i).Group = NowGroup Then
                ChangeFiles(i).ModulePath = AdjustPath(ChangeFiles(i).ModulePath)
                ChangeFiles(i).ModuleName = AdjustModuleName(ChangeFiles(i).ModuleName)
                Dim p As String
                p = ModulePath + ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName
                ChangeFiles(i).WriteStatus = CheckWriteStatus(p)
            End If
        Next
        Return ret
    End Function

    Private Function CheckWriteStatus(ByVal CPath As String) As Integer
        Return (0)
    End Function

    ''' <summary>
    ''' Takes the process snapshot first, because TerminateApp reads ProInfo. Next it adds
    ''' separators to the paths of all entries and marks which NowGroup files to end. It stops
    ''' SERVICE entries before it ends processes. The result is 1 when any TerminateApp call
    ''' returned nonzero.
    ''' </summary>
    Function DestroyApp() As Integer
        Dim ret As Integer
        ActiveProcess = 0
        ret = 0
        EnumProcess()

        For i As Integer = 0 To ChangeFilesIndex
            ChangeFiles(i).ModulePath = AdjustPath(ChangeFiles(i).ModulePath)
            ChangeFiles(i).ModuleName = AdjustModuleName(ChangeFiles(i).ModuleName)

        Next
        ''TerminateExe が1のとき、実行ファイルかつオーバーライトするファイルを TerminateExeを1に
        For i As Integer = 0 To ChangeFilesIndex
            If ChangeFiles(i).Group = NowGroup Then
                ' InStr finds ".EXE" anywhere in the name, so a name such as "x.exe.config" is
                ' also marked.
                If (InStr(StrConv(ChangeFiles(i).ModuleName, VbStrConv.Uppercase), ".EXE") = 0) Then
                    ChangeFiles(i).TerminateExe = 0
                Else
                    ChangeFiles(i).TerminateExe = 1
                End If
                If ChangeFiles(i).Execute = 2 Then
                    If ChangeFiles(i).TerminateExe = 1 Then ChangeFiles(i).TerminateExe = 0
                End If
                If StrConv(ChangeFiles(i).Command, VbStrConv.Uppercase) = "COPYMYSELF" Then
                    'MeVersionは終了しなくてよい
                    ChangeFiles(i).TerminateExe = 0
                End If
            End If
        Next
        '' サービス機能を停止
        For i As Integer = 0 To ChangeFilesIndex
            If ChangeFiles(i).Group = NowGroup Then
                If StrConv(ChangeFiles(i).Command, VbStrConv.Uppercase) = "SERVICE" Then
                    ' The extra parentheses pass the name by value, so the call cannot change the
                    ' entry's ModuleName even through a ByRef parameter.
                    Call Service.SetServiceStatus((ChangeFiles(i).ModuleName), Service.SERVICE_CONTROL_STOP)
                End If
            End If
        Next

        '' Terminate実行ファイルを終了する
        For i As Integer = 0 To ChangeFilesIndex
            If ChangeFiles(i).Group = NowGroup Then
                If ChangeFiles(i).TerminateExe = 1 Then
                    Dim fn As String
                    fn = ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName
                    ' TerminateApp compares this path, ignoring case, with each process's full
                    ' main-module path. ModulePath must therefore be the same absolute folder the
                    ' process was started from.
                    If TerminateApp(fn) <> 0 Then
                        ActiveProcess += 1
                        ret = 1
                        ChangeFiles(i).TerminateExe = 2
                    Else

                    End If

                End If
            End If
        Next
        Return (ret)

    End Function

    ''' <summary>
    ''' For each snapshot row whose main-module path matches, it tries up to five rounds. Rounds 1,
    ''' 2, 4 and 5 ask the process to close its main window; round 3 kills it. Each round where the
    ''' process still exists waits one second. The result is 0 once the process is gone and 1 after
    ''' the fifth round. Each matching row overwrites the result, so the last match decides what is
    ''' returned.
    ''' </summary>
    Private Function TerminateApp(ByVal ModPath As String) As Integer
        Dim i As Integer
        Dim ret As Integer
        ret = 0
        For i = 0 To UBound(ProInfo)
            If StrConv(ModPath, VbStrConv.Uppercase) = StrConv(ProInfo(i).FileName, VbStrConv.Uppercase) Then
                Dim ProcessToDispose() As System.Diagnostics.Process
                Dim Try2Destroy As Integer
                Dim go As Integer           ' 属性繰り返し制御フラグ
                Dim ErCn As Integer         ' 終了トライ回数
                Dim k As Integer            ' プロセスの古い順から何個目かを表す添字

                go = 0
                ErCn = 5
                While (go = 0)
                    ''同一実行ファイルの一覧を取得する
                    ProcessToDispose = Process.GetProcessesByName(ProInfo(i).ProcessName).Where(Function(P) P.Id = ProInfo(i).id).ToArray()

                    ''該当プロセスが無ければ抜ける
                    Try
                        ' ToArray gives an empty array rather than Nothing, so UBound returns -1
                        ' here and the exit path below runs.
                        Try2Destroy = UBound(ProcessToDispose)
                    Catch ex As Exception
                        Try2Destroy = -1
                        go = 1
                        ret = 0
                    End Try

                    If (Try2Destroy = -1) Then
                        ret = 0
                        go = -1
                    Else
                        For k = 0 To Try2Destroy
                            If ErCn = 3 Then
                                ''プロセス終了
                                ProcessToDispose(k).Kill()
                            Else
                                ''プロセスの終了要求を出す
                                ProcessToDispose(k).CloseMainWindow()

                            End If

                        Next
                        Thread.Sleep(1000)
                    End If
                    ErCn = ErCn - 1
                    If (ErCn = 0) Then
                        ret = 1
                        go = -1
                    End If

                End While
            End If

        Next
        Return (ret)

    End Function

    Function EnumProcess() As Integer
        Dim AllProcess() As Process
        ' MainModule throws for processes this program may not inspect. Those rows keep their Id
        ' and get "" names, so they never match a path in TerminateApp.
        AllProcess = Process.GetProcesses
        ' Starts with one blank row so ProInfo is never Nothing, even when no process is listed.
        ReDim ProInfo(0)
        ProInfo(0).FileName = ""
        ProInfo(0).id = 0
        ProInfo(0).ModuleName = ""
        Dim ub As Integer
        Try
            ub = UBound(AllProcess)
        Catch ex As Exception
            ub = -1
        End Try

        Dim mn As String
        mn = ""
        For i As Integer = 0 To ub

            ReDim Preserve ProInfo(i)
            ProInfo(i).id = AllProcess(i).Id
            Try
                ProInfo(i).ProcessName = AllProcess(i).ProcessName
            Catch ex As Exception
                ProInfo(i).ProcessName = ""
            End Try
            Try
                mn = AllProcess(i).MainModule.ModuleName
            Catch ex As Exception
                mn = ""
            End Try

            ProInfo(i).ModuleName = mn
            Try
                mn = AllProcess(i).MainModule.FileName
            Catch ex As Exception
                mn = ""
            End Try

            ProInfo(i).FileName = mn
        Next

        Return (ub)

    End Function

    ''' <summary>
    ''' Handles NowGroup entries by command. DELETEFILE removes ModulePath + ModuleName; File.Delete
    ''' raises no error for a missing file. DELETEDIR removes the ModulePath folder;
    ''' Directory.Delete without the recursive flag fails on a folder that is not empty. Either
    ''' failure sets status 128 or 129 and makes the result 1.
    ''' </summary>
    Function DeleteUpDateFiles() As Integer
        Dim ret As Integer
        Dim p As String
        Dim fn As String

        ret = 0
        fn = ""
        For i As Integer = 0 To ChangeFilesIndex
            If ChangeFiles(i).Group = NowGroup Then
                p = ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName

                fn = fn + p + vbCrLf
                ChangeFiles(i).CopyStatus = 0
                Dim cmd As String
                cmd = StrConv(Trim(ChangeFiles(i).Command), VbStrConv.Uppercase)
                Select Case cmd
                    Case "DELETEFILE"
                        Try
                            IO.File.Delete(p)
                        Catch ex As Exception
                            ChangeFiles(i).CopyStatus = 128
                            ret = 1
                        End Try
                    Case "DELETEDIR"
                        Try
                            IO.Directory.Delete(ChangeFiles(i).ModulePath)
                        Catch ex As Exception
                            ChangeFiles(i).CopyStatus = 129
                            ret = 1
                        End Try
                End Select
            End If
        Next
        Return ret

    End Function
    ''' <summary>
    ''' For NowGroup entries, COPY and COPYBAK copy BPath + SourcePath + ModuleName over ModulePath
    ''' + ModuleName; COPYBAK first saves the old target as ".BAK". COPYMYSELF only records its
    ''' source and name. Each copy entry is checked in turn: a missing source gives 1, a wrong MD5
    ''' gives 2, a folder that cannot be made gives 3, and a failed backup or copy gives 4. The
    ''' result is 1 when any entry failed.
    ''' </summary>
    Function CopyUpDateFiles() As Integer
        Dim BPath As String     ''移動元パス。%TEMP%が既に置き換えられている
        Dim ret As Integer

        ret = 0
        BPath = SourceInstallPath
        If BPath = "" Then BPath = IO.Path.GetTempPath     ''移動元が無い場合、%TEMP%にする
        BPath = AdjustPath(BPath)
        ModulePath = AdjustPath(ModulePath)
        Dim ub As Integer
        ub = ChangeFilesIndex
        Dim fn As String
        Dim SrcFile As String
        Dim DstFile As String
        Dim Cmd As String
        Dim CopyType As Integer

        fn = ""     '' モーダルダイアログの表示用に、全てのファイル名称を文字列として表すパラメータ

        For i As Integer = 0 To ub
            If ChangeFiles(i).Group = NowGroup Then
                Cmd = StrConv(Trim(ChangeFiles(i).Command), VbStrConv.Uppercase)
                CopyType = 0
                Select Case (Cmd)
                    Case "COPY"
                        CopyType = 1
                    Case "COPYBAK"
                        CopyType = 2
                    Case "COPYMYSELF"
                        ' SourcePath is used here as stored, without AdjustPath, so it must
                        ' already end with "\" when it is not empty.
                        MySelfUpdatePath = BPath + ChangeFiles(i).SourcePath
                        MySelfUpdateName = ChangeFiles(i).ModuleName
                End Select
                ChangeFiles(i).CopyStatus = 0
                If CopyType <> 0 Then

                    ChangeFiles(i).SourcePath = AdjustPath(ChangeFiles(i).SourcePath)
                    ChangeFiles(i).ModulePath = AdjustPath(ChangeFiles(i).ModulePath)

                    SrcFile = BPath + ChangeFiles(i).SourcePath + ChangeFiles(i).ModuleName
                    DstFile = ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName
                    fn = fn + SrcFile + "->" + DstFile + vbCrLf
                    ' The path argument is "", so SrcFile is checked as a full path.
                    If CheckFileExist("", SrcFile) = 0 Then
                        ChangeFiles(i).CopyStatus = 1
                        ret = 1
                    Else
                        If ChangeFiles(i).MD5 <> "" Then
                            ' The MD5 strings are compared with case, and GetMD5File writes
                            ' lower-case hex, so a stored MD5 must be lower case to match.
                            If ChangeFiles(i).MD5 <> GetMD5File(SrcFile) Then
                                ChangeFiles(i).CopyStatus = 2
                                ret = 1
                            End If
                        End If
                    End If
                    ''コピー先のディレクトリが存在しなければ作る
                    If CheckFileExist(ChangeFiles(i).ModulePath, "*.*") = 0 Then
                        Dim j, j2 As Integer
                        j = ChangeFiles(i).CopyStatus
                        j2 = ret
                        ''すでに存在しない
                        ChangeFiles(i).CopyStatus = 3       '' パス生成エラー
                        ret = 1
                        Try
                            IO.Directory.CreateDirectory(ChangeFiles(i).ModulePath)
                            ChangeFiles(i).CopyStatus = j   ''構わない 
                            ret = j2
                        Catch ex As Exception

                        End Try
                    End If
                    If ChangeFiles(i).CopyStatus = 0 Then
                        If (CopyType = 2) Then
                            Try
                                Dim HasReadOnlyAttr As Boolean
                                HasReadOnlyAttr = False
                                ' File.Copy with overwrite fails on a read-only or hidden target,
                                ' so both attributes are cleared on an old .BAK first.
                                ' HasReadOnlyAttr records whether Hidden was cleared, so Hidden
                                ' can be set again after the copy; read-only is not restored.
                                If IO.File.Exists(DstFile + ".BAK") Then
                                    '' Readonly属性ファイルの場合解除する
                                    If (IO.File.GetAttributes(DstFile + ".BAK") And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                        IO.File.SetAttributes(DstFile + ".BAK", IO.File.GetAttributes(DstFile + ".BAK") Xor IO.FileAttributes.ReadOnly)
                                    End If
                                    '' Hidden属性ファイルの場合解除する
                                    If (IO.File.GetAttributes(DstFile + ".BAK") And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then
                                        IO.File.SetAttributes(DstFile + ".BAK", IO.File.GetAttributes(DstFile + ".BAK") Xor IO.FileAttributes.Hidden)
                                        HasReadOnlyAttr = True
                                    End If
                                End If

                                ' When the target does not exist yet, no backup is made and this
                                ' is not an error.
                                If IO.File.Exists(DstFile) Then IO.File.Copy(DstFile, DstFile + ".BAK", True)
                                If (HasReadOnlyAttr <> False) Then
                                    IO.File.SetAttributes(DstFile + ".BAK", IO.File.GetAttributes(DstFile + ".BAK") Or IO.FileAttributes.Hidden)
                                End If
                            Catch ex As Exception
                                ChangeFiles(i).CopyStatus = 4   ''BACKUP失敗
                                ret = 1
                            End Try
                        End If
                    End If
                    ''バックアップに失敗したら上書きしない
                    If ChangeFiles(i).CopyStatus = 0 Then
                        Dim HasReadOnlyAttr2 As Boolean
                        HasReadOnlyAttr2 = False
                        Try
                            ' The same attribute clearing as for the .BAK: Hidden is put back
                            ' after the overwrite, and read-only stays cleared. A failure while
                            ' clearing sets status 4.
                            If IO.File.Exists(DstFile) Then
                                '' Readonly属性ファイルの場合解除する
                                If (IO.File.GetAttributes(DstFile) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                    IO.File.SetAttributes(DstFile, IO.File.GetAttributes(DstFile) Xor IO.FileAttributes.ReadOnly)
                                End If
                                '' Hidden属性ファイルの場合解除する
                                If (IO.File.GetAttributes(DstFile) And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then
                                    IO.File.SetAttributes(DstFile, IO.File.GetAttributes(DstFile) Xor IO.FileAttributes.Hidden)
                                    HasReadOnlyAttr2 = True
                                End If
                            End If
                        Catch ex As Exception
                            ChangeFiles(i).CopyStatus = 4   ''BACKUP失敗
                            ret = 1
                        End Try
                        Try
                            IO.File.Copy(SrcFile, DstFile, True)
                            If (HasReadOnlyAttr2 <> False) Then
                                IO.File.SetAttributes(DstFile, IO.File.GetAttributes(DstFile) Or IO.FileAttributes.Hidden)
                            End If
                        Catch ex As Exception
                            ChangeFiles(i).CopyStatus = 4   ''BACKUP失敗
                            ret = 1
                        End Try

                        '移動元ファイル削除（コピーに失敗したら残す）
                        Try
                            ' Errors while deleting the source are ignored and do not change the
                            ' status.
                            If ChangeFiles(i).CopyStatus = 0 Then IO.File.Delete(SrcFile)
                        Catch ex As Exception
                        End Try
                    End If

                End If

            End If
        Next
        Return (ret)
    End Function

    ''書き込みファイルを実行する 
    Function ExecuteUpdateFile() As Integer
        Dim ret As Integer
        Dim fn As String
        ret = 0
        For i As Integer = 0 To ChangeFilesIndex
            Dim rt As Integer
            If ChangeFiles(i).Group = NowGroup Then
                Select Case ChangeFiles(i).Execute
                    Case 0  'Do Nothing
                    Case 1  'Shellで起動する
                        fn = ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName
                        Dim CmdLine As String
                        CmdLine = ChangeFiles(i).CommandLine

                        rt = 0
                        Try
                            ' Both the file and the whole CommandLine are quoted, so the command
                            ' line is passed as one argument: "C:\a\b.exe" "-x 1". An empty
                            ' CommandLine still passes "".
                            Shell("""" + fn + """ """ + CmdLine + """", AppWinStyle.MinimizedFocus)
                        Catch ex As Exception
                            rt = 1
                        End Try

                        Thread.Sleep(500)
                        If rt = 1 Then
                            ret = 1
                            ChangeFiles(i).Execute = 999
                        End If
                    Case 2
                        ' service
                        If StrConv(ChangeFiles(i).Command, VbStrConv.Uppercase) = "SERVICE" Then
                            ' A false result from SetServiceStatus counts as a failure.
                            If Service.SetServiceStatus((ChangeFiles(i).ModuleName), Service.SERVICE_START) Then

                            Else
                                ret = 1
                                ChangeFiles(i).Execute = 999
                            End If
                        End If
                    Case 3  'Shellで起動して待つ
                        fn = ChangeFiles(i).ModulePath + ChangeFiles(i).ModuleName
                        Dim CmdLine As String

                        CmdLine = ChangeFiles(i).CommandLine


                        rt = 0
                        Try
                            ' Waits for the started program for up to 60000 ms.
                            Shell("""" + fn + """ """ + CmdLine + """", AppWinStyle.MinimizedFocus, True, 60000)
                        Catch ex As Exception
                            rt = 1
                        End Try

                        If rt = 1 Then
                            ret = 1
                            ChangeFiles(i).Execute = 999
                        End If

                End Select
            End If

        Next
        Return ret
    End Function

    'Get FileName's MD5
    Function GetMD5File(ByVal FileName As String) As String
        Dim FS As System.IO.FileStream
        Dim b() As Byte
        Try
            FS = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ReDim b(FS.Length - 1)
            FS.Read(b, 0, b.Length)
            FS.Close()
        Catch ex As Exception
            Return ""
        End Try
        Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim byteData As Byte() = md5.ComputeHash(b)
        Dim stb As StringBuilder = New StringBuilder()
        Dim bData As Byte
        For Each bData In byteData
            stb.Append(bData.ToString("x2"))
        Next
        Return (stb.ToString())
    End Function

    'XML に INfoを吐き出す
    Function XMLOutPut(ByVal cls As UpDateFile, ByVal FileName As String)
        Dim Xs As New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim FS As System.IO.FileStream = New System.IO.FileStream(FileName, System.IO.FileMode.Create)
        Xs.Serialize(FS, cls)
        FS.Close()

    End Function

    'XML から Infoを読み込む
    ''結果:  0   正常読み込み
    '' 1   入力ファイルエラー
    '' 2   デコードエラー
    Function XMLInput(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        Dim Xs As New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim FS As System.IO.FileStream
        Dim rt As Integer
        rt = 0
        Try
            FS = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            rt = 1
            XMLInput = rt
            Exit Function
        End Try
        Try
            cls = Xs.Deserialize(FS)
        Catch ex As Exception
            rt = 2
        End Try
        FS.Close()
        XMLInput = rt
    End Function

    ''' <summary>
    ''' Adds the message and a CRLF to Execute_Update_Log. While the log is still Nothing, &amp;
    ''' treats it as "".
    ''' </summary>
    Sub WriteLog_EU(ByVal msg)
        Execute_Update_Log &= msg & vbCrLf
    End Sub

End Class
