Imports System.Xml.Serialization
Imports System.IO
Imports System.Diagnostics
Imports System.Threading
Public Class UpDateFile
    ''' <summary>
    ''' Snapshot of running processes that EnumProcess fills and TerminateApp reads; it must be
    ''' filled before TerminateApp runs, because TerminateApp takes UBound of it without a guard.
    ''' </summary>
    <XmlIgnore()> Private ProInfo() As typProcessInfo
    ''' <summary>
    ''' Count of processes in the current group that DestroyApp found running; it is reset to 0 at
    ''' the start of each DestroyApp call.
    ''' </summary>
    <XmlIgnore()> Public ActiveProcess As Integer
    ''' <summary>
    ''' One update entry. The fields without XmlIgnore are read from or written to the XML file;
    ''' WriteStatus, TerminateExe and CopyStatus are run-time results and are not persisted.
    ''' </summary>
    Structure typFileStat
        Dim Group As Integer
        Dim ModuleName As String
        Dim ModulePath As String
        Dim SourcePath As String
        Dim MD5 As String
        ''' <summary>
        ''' Launch mode read by ExecuteUpdateFile: 0 means nothing, 1 starts without waiting, 3
        ''' starts and waits up to 60 seconds, and 2 starts a service when Command is SERVICE. It is
        ''' set to 999 when starting fails. DestroyApp never terminates an entry with mode 2.
        ''' </summary>
        Dim Execute As Integer
        Dim Command As String
        Dim CommandLine As String
        Dim OriginalFilePath As String
        <XmlIgnore()> Dim WriteStatus As Integer
        ''' <summary>
        ''' 0 means not targeted and 1 means targeted for termination. DestroyApp sets 2 when
        ''' TerminateApp reported the process still present after its close and kill passes.
        ''' </summary>
        <XmlIgnore()> Dim TerminateExe As Integer
        ''' <summary>
        ''' 0 means success. CopyUpDateFiles sets 1 when the source is missing, 2 on an MD5
        ''' mismatch, 3 when the target directory could not be created, and 4 when the backup or
        ''' copy threw. DeleteUpDateFiles sets 128 and 129 for failed file and directory deletes.
        ''' </summary>
        <XmlIgnore()> Dim CopyStatus As Integer
    End Structure
    Structure typProcessInfo
        Dim id As Integer
        Dim ProcessName As String
        Dim ModuleName As String
        Dim FileName As String
    End Structure

    ''' <summary>
    ''' Holds the class-level ModuleName and ModulePath. GetModulePath searches for that ModuleName,
    ''' and CheckChangeFileStatus and CopyUpDateFiles use that ModulePath.
    ''' </summary>
    Private FileStat As typFileStat

    Private lLookSearchPathIdx As Integer
    Public SearchPath() As String
    Private lLookFoundPathIdx As Integer
    ''' <summary>
    ''' Directories where GetModulePath found the module, in SearchPath order; DecodePathParm
    ''' substitutes element 0 for %FOUNDPATH%.
    ''' </summary>
    <XmlIgnore()> Public FoundPath() As String

    Private lChangeFileIdx As Integer
    ''' <summary>
    ''' Update entries in file order. Each step below acts only on entries whose Group equals
    ''' NowGroup.
    ''' </summary>
    Public ChangeFiles() As typFileStat
    ''' <summary>
    ''' Root that CopyUpDateFiles prefixes to each entry's SourcePath; when it is empty the temp
    ''' folder is used instead.
    ''' </summary>
    Public SourceInstallPath As String
    Public DefaultInstallPath As String
    ''' <summary>
    ''' Filled by CopyUpDateFiles for a COPYMYSELF entry, instead of copying that entry.
    ''' </summary>
    <XmlIgnore()> Public MySelfUpdatePath As String
    <XmlIgnore()> Public MySelfUpdateName As String
    <XmlIgnore()> Public NowGroup As Integer
    <XmlIgnore()> Public Execute_Update_Log As String

    Public Function AddUpdateFiles(ByVal MotoFile As String, ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String)
        Dim ChgIdx As Integer

        ' The new entry's ModuleName and ModulePath are stored exactly as passed; normalisation
        ' happens later, in DestroyApp and CopyUpDateFiles.
        ChgIdx = AddChangeFiles(CPath, CFile, SPath, Exec, Cmd)
        If MotoFile <> "" Then
            ' GetMD5File returns "" when the file cannot be read, which CopyUpDateFiles treats the
            ' same as no checksum, so the content check is skipped.
            ChangeFiles(ChgIdx).MD5 = GetMD5File(MotoFile)
        Else
            ChangeFiles(ChgIdx).MD5 = ""
        End If
        ChangeFiles(ChgIdx).OriginalFilePath = MotoFile

    End Function

    Public Function AddChangeFiles(ByVal CPath As String, ByVal CFile As String, ByVal SPath As String, ByVal Exec As Integer, ByVal Cmd As String) As Integer
        Dim UbData As Integer
        Dim e As Exception


        Try
            ' UBound throws on a Nothing array, so the catch turns "no entries yet" into -1. The
            ' first append then goes 0 to index 0.
            UbData = UBound(ChangeFiles)
        Catch e
            UbData = -1
        End Try
        UbData = UbData + 1
        ReDim Preserve ChangeFiles(UbData)
        ' New entries always start in group 0; a caller that wants another group changes it
        ' afterwards.
        ChangeFiles(UbData).Group = 0
        ChangeFiles(UbData).ModuleName = CFile
        ChangeFiles(UbData).ModulePath = CPath
        ChangeFiles(UbData).SourcePath = SPath
        ChangeFiles(UbData).Execute = Exec
        ChangeFiles(UbData).Command = Cmd
        ChangeFiles(UbData).CommandLine = ""
        ' Returns the index of the new entry so the caller can fill in more fields, as
        ' AddUpdateFiles does.
        AddChangeFiles = UbData
    End Function

    Public Function GetMaxGroupNum() As Integer
        Dim UbData As Integer
        Dim idx As Integer
        Dim MaxNum As Integer
        Dim e As Exception

        Try
            UbData = UBound(ChangeFiles)
        Catch e
            UbData = -1
        End Try
        ' Stays -1 when there are no entries. For groups 0, 2 and 1 the loop ends with 2.
        MaxNum = -1
        For idx = 0 To UbData
            If MaxNum < ChangeFiles(idx).Group Then
                MaxNum = ChangeFiles(idx).Group
            End If
        Next
        GetMaxGroupNum = MaxNum
    End Function
    <XmlIgnore()> Public Property ChangeFilesIndex() As Integer
        Get
            Dim e As Exception

            Try
                ' Derived from the array on every read. The setter below writes a field that this
                ' getter does not read, so assigning the property has no effect on the value
                ' returned.
                ChangeFilesIndex = UBound(ChangeFiles)
            Catch e
                ChangeFilesIndex = -1
            End Try
        End Get
        Set(ByVal value As Integer)
            lChangeFileIdx = value
        End Set
    End Property

    Public Sub New()
        FileStat.ModuleName = ""
        FileStat.ModulePath = ""
        ' Search and found lists start as Nothing, and the Index properties report that as -1.
        InitSearchPathList()
        InitFoundPathList()
    End Sub
    Public Property ModuleName() As String
        Get
            ModuleName = FileStat.ModuleName
        End Get
        Set(ByVal value As String)
            ' Strips one leading backslash, so "\app.exe" is stored as "app.exe". XmlSerializer
            ' also goes through this setter when loading.
            FileStat.ModuleName = AdjustModuleName(value)
        End Set
    End Property
    Public Property ModulePath() As String
        Get
            ModulePath = FileStat.ModulePath
        End Get
        Set(ByVal value As String)
            ' Always stored with a trailing backslash unless empty, so module names can be
            ' appended directly.
            FileStat.ModulePath = AdjustPath(value)
        End Set
    End Property

    '***************************************************************
    ' SearchPath
    '***************************************************************

    <XmlIgnore()> Public Property SearchPathIndex() As Integer
        Get
            Dim e As Exception

            Try
                SearchPathIndex = UBound(SearchPath)
            Catch e
                SearchPathIndex = -1
            End Try
        End Get
        Set(ByVal value As Integer)
            lLookSearchPathIdx = value
        End Set
    End Property
    <XmlIgnore()> Public Property FoundPathIndex() As Integer
        Get
            Dim e As Exception

            Try
                FoundPathIndex = UBound(FoundPath)
            Catch e
                FoundPathIndex = -1
            End Try
        End Get
        Set(ByVal value As Integer)
            lLookFoundPathIdx = value
        End Set
    End Property

    Public Function InitSearchPathList()
        lLookSearchPathIdx = -1
        SearchPath = Nothing
    End Function

    Public Function AddSearchPathList(ByVal EntSearchPath As String) As Integer
        Dim UbData As Integer

        ' -1 when the list is Nothing, so the first entry lands at index 0.
        UbData = SearchPathIndex
        UbData = UbData + 1
        ReDim Preserve SearchPath(UbData)
        SearchPath(UbData) = EntSearchPath
        ' Returns the new upper bound, which is the index of the path just added.
        AddSearchPathList = SearchPathIndex
    End Function

    Public Function InitFoundPathList()
        lLookFoundPathIdx = -1
        FoundPath = Nothing
    End Function

    Public Function AddFoundPathList(ByVal EntFoundPath As String) As Integer
        Dim UbData

        UbData = FoundPathIndex
        UbData = UbData + 1
        ReDim Preserve FoundPath(UbData)
        FoundPath(UbData) = EntFoundPath
        ' Same growth rule as AddSearchPathList; -1 from FoundPathIndex means the first path found
        ' goes to index 0.
        AddFoundPathList = FoundPathIndex
    End Function
    Public Function DecodePathParm(ByVal SoStr As String) As String
        Dim SeqStr As String
        Dim DecStr As String
        Dim idx As Integer
        Dim HitSt As Integer
        Dim HitEnd As Integer
        SeqStr = SoStr
        idx = 1

        ' idx is cleared at the top and nothing sets it back to 1, so the body runs once. Each
        ' token is replaced only at its first occurrence, in the order listed below.
        Do While idx = 1
            idx = 0
            ' Matching is case-insensitive because InstrEx compares against an upper-cased copy.
            ' For example, "%windows%\x" becomes the windir value followed by "\x".
            If InstrEx(SeqStr, "%WINDOWS%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetEnvironmentVariable("windir")
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%MYDOCUMENT%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%PROGRAMFILES%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%SYSTEM%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%DESKTOP%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%STARTMENU%", HitSt, HitEnd) Then
                DecStr = System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%TEMP%", HitSt, HitEnd) Then
                ' GetTempPath already ends in a backslash, so "%TEMP%app" becomes the temp folder
                ' with "app" appended directly.
                DecStr = System.IO.Path.GetTempPath()
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%APPPATH%", HitSt, HitEnd) Then
                DecStr = GetAppPath()
                ' GetAppPath returns the directory without a trailing backslash; AdjustPath adds
                ' one to match the other path values.
                DecStr = AdjustPath(DecStr)
                SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
            End If
            If InstrEx(SeqStr, "%FOUNDPATH%", HitSt, HitEnd) Then
                ' When GetModulePath has found nothing, the %FOUNDPATH% token is left in the
                ' string unchanged.
                If FoundPathIndex <> -1 Then
                    DecStr = FoundPath(0)
                    SeqStr = MidEx(SeqStr, HitSt, HitEnd, DecStr)
                End If
            End If
        Loop
        DecodePathParm = SeqStr

    End Function
    ''' <summary>
    ''' Returns the 1-based position of prmStr, or 0 when it is absent; in that case HitSt and
    ''' HitEnd are left untouched. HitEnd points just past the match: in "%TEMP%x", HitSt is 1 and
    ''' HitEnd is 7.
    ''' </summary>
    Private Function InstrEx(ByVal soStr As String, ByVal prmStr As String, ByRef HitSt As Integer, ByRef HitEnd As Integer) As Integer
        Dim HitPos As Integer
        Dim HitLen As Integer = 0
        Dim UpperStr As String
        Dim e As Exception

        Try
            ' StrConv on Nothing falls into the catch, and the empty string then gives no match.
            UpperStr = StrConv(soStr, vbUpperCase)
        Catch e
            UpperStr = ""
        End Try


        HitPos = InStr(UpperStr, prmStr)
        If HitPos = 0 Then
            Return 0
        End If
        HitSt = HitPos
        HitEnd = HitPos + Len(prmStr)
        InstrEx = HitPos
    End Function
    ''' <summary>
    ''' Replaces the characters from St up to En-1 with ChStr. With "%TEMP%x", St 1 and En 7, the
    ''' front part is "", the back part is "x", and the result is ChStr followed by "x".
    ''' </summary>
    Private Function MidEx(ByVal SoStr As String, ByVal St As Integer, ByVal En As Integer, ByVal ChStr As String) As String
        Dim FtStr As String
        Dim BkStr As String
        Dim AfStr As String

        FtStr = Mid(SoStr, 1, St - 1)
        BkStr = Mid(SoStr, En, Len(SoStr))
        AfStr = FtStr + ChStr + BkStr
        MidEx = AfStr
    End Function
    Public Function ExpandPathParams() As Object
        Dim idx As Integer

        ' Only SourceInstallPath, ModulePath and SourcePath are expanded; ModuleName and
        ' CommandLine keep any tokens literally. The copy and delete steps concatenate these
        ' fields, so this must run before them.
        SourceInstallPath = DecodePathParm(SourceInstallPath)
        For idx = 0 To ChangeFilesIndex
            ChangeFiles(idx).ModulePath = DecodePathParm(ChangeFiles(idx).ModulePath)
            ChangeFiles(idx).SourcePath = DecodePathParm(ChangeFiles(idx).SourcePath)
        Next
    End Function
    Public Function GetModulePath(ByVal SMode As Integer) As Integer
        Dim Retc As Integer
        Dim idx As Integer
        Dim FindPath As String
        Dim SoStr As String

        Retc = 0

        ' SearchPath entries are overwritten with their decoded form, so a later call works on
        ' paths that are already expanded.
        For idx = 0 To SearchPathIndex
            SearchPath(idx) = DecodePathParm(SearchPath(idx))
        Next
        SoStr = StrConv(FileStat.ModuleName, vbUpperCase)
        ' Every search path that contains the module is appended. FoundPath is not cleared here,
        ' so a repeated call adds duplicates unless InitFoundPathList runs first.
        For idx = 0 To SearchPathIndex
            FindPath = SearchPath(idx)
            If CheckFileExist(FindPath, ModuleName) Then
                AddFoundPathList(FindPath)
            End If
        Next
        GetModulePath = Retc
    End Function
    Public Function AdjustPath(ByVal EntPath As String) As String
        Dim Lens As Integer

        Lens = Len(EntPath)
        If Lens <> 0 Then
            ' "C:\App" becomes "C:\App\", while an empty path stays empty. This lets
            ' CopyUpDateFiles pass "" plus a full path to CheckFileExist.
            If Mid(EntPath, Lens, 1) <> "\" Then
                EntPath = EntPath + "\"
            End If
        End If
        AdjustPath = EntPath
    End Function
    Public Function AdjustModuleName(ByVal EntModName As String) As String
        If Len(EntModName) <> 0 Then
            If Mid(EntModName, 1, 1) = "\" Then
                EntModName = Mid(EntModName, 2)
            End If
        End If
        AdjustModuleName = EntModName
    End Function
    Private Function CheckFileExist(ByVal CheckPath As String, ByVal CheckFile As String) As Integer
        Dim RetStr As String

        CheckFileExist = 0
        CheckPath = AdjustPath(CheckPath)
        CheckFile = AdjustModuleName(CheckFile)
        ' Dir returns the first matching name or "". The extra attribute flags make read-only,
        ' hidden and system files count as present too. With "*.*" this checks whether a directory
        ' contains any matching entry.
        RetStr = Dir(CheckPath + CheckFile, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)

        If RetStr <> "" Then
            CheckFileExist = 1
        End If

    End Function
    Public Function CheckChangeFileStatus() As Integer
        Dim Retc As Integer
        Dim idx As Integer
        Dim FullPath As String

        Retc = 0

        For idx = 0 To ChangeFilesIndex
            If ChangeFiles(idx).Group = NowGroup Then
                ChangeFiles(idx).ModulePath = AdjustPath(ChangeFiles(idx).ModulePath)
                ChangeFiles(idx).ModuleName = AdjustModuleName(ChangeFiles(idx).ModuleName)
                ' Prefixes the class-level ModulePath to each entry's own path, unlike the copy
                ' and delete steps, which use the entry path alone.
                FullPath = ModulePath + ChangeFiles(idx).ModulePath + ChangeFiles(idx).ModuleName
                ChangeFiles(idx).WriteStatus = CheckWriteStatus(FullPath)
            End If
        Next

        CheckChangeFileStatus = Retc
    End Function
    Private Function CheckWriteStatus(ByVal CPath As String) As Integer

    End Function
    Public Function DestroyApp() As Integer
        Dim Retc As Integer = 0
        Dim idx As Integer
        Dim IsExist As Integer
        Dim processlen As Integer
        Dim strname As String
        Dim ModuleName As String
        Dim FileName As String
        Dim resultBool As Boolean

        ActiveProcess = 0
        ' Takes the process snapshot that TerminateApp needs; EnumProcess leaves ProInfo with at
        ' least one element, so the UBound there does not throw.
        processlen = EnumProcess()
        For idx = 0 To ChangeFilesIndex
            ' Normalises every entry, not only the current group, because later steps build full
            ' paths as ModulePath plus ModuleName.
            ChangeFiles(idx).ModulePath = AdjustPath(ChangeFiles(idx).ModulePath)
            ChangeFiles(idx).ModuleName = AdjustModuleName(ChangeFiles(idx).ModuleName)
        Next
        For idx = 0 To ChangeFilesIndex
            If ChangeFiles(idx).Group = NowGroup Then
                strname = StrConv(ChangeFiles(idx).ModuleName, vbUpperCase)
                ' Any name containing ".EXE" counts, in any case and at any position, so
                ' "tool.exe" and "tool.exe.config" are both targeted.
                If InStr(strname, ".EXE") = 0 Then
                    ChangeFiles(idx).TerminateExe = 0
                Else
                    ChangeFiles(idx).TerminateExe = 1
                End If
                ' Mode-2 entries are services; they are stopped in the next loop and not killed.
                ' COPYMYSELF entries are also excluded from termination.
                If ChangeFiles(idx).Execute = 2 AndAlso ChangeFiles(idx).TerminateExe = 1 Then
                    ChangeFiles(idx).TerminateExe = 0
                End If
                If StrConv(ChangeFiles(idx).Command, vbUpperCase) = "COPYMYSELF" Then
                    ChangeFiles(idx).TerminateExe = 0
                End If
            End If
        Next

        ' Services are asked to stop before any process is closed.
        For idx = 0 To ChangeFilesIndex
            If ChangeFiles(idx).Group = NowGroup Then
                If StrConv(ChangeFiles(idx).Command, vbUpperCase) = "SERVICE" Then
                    ModuleName = ChangeFiles(idx).ModuleName
                    resultBool = Service.SetServiceStatus(ModuleName, Service.SERVICE_CONTROL_STOP)
                End If
            End If
        Next

        For idx = 0 To ChangeFilesIndex
            If ChangeFiles(idx).Group = NowGroup Then
                If ChangeFiles(idx).TerminateExe = 1 Then
                    FileName = ChangeFiles(idx).ModulePath & ChangeFiles(idx).ModuleName
                    ' A non-zero result means the process was still running after all attempts; it
                    ' is counted and marked 2, and DestroyApp then returns 1.
                    IsExist = TerminateApp(FileName)
                    If IsExist Then
                        ActiveProcess += 1
                        Retc = 1
                        ChangeFiles(idx).TerminateExe = 2
                    End If
                End If
            End If
        Next

        DestroyApp = Retc

    End Function
    Private Function TerminateApp(ByVal ModPath As String) As Integer
        Dim StsMod As Integer
        Dim idx2 As Integer
        Dim idx3 As Integer
        Dim MaxProcess As Integer

        TerminateApp = 0
        MaxProcess = UBound(ProInfo)
        StsMod = 0
        For idx2 = 0 To MaxProcess
            Dim str1 As String
            Dim str2 As String

            str1 = StrConv(ModPath, vbUpperCase)
            str2 = StrConv(ProInfo(idx2).FileName, vbUpperCase)
            ' Paths are compared upper-cased, so "C:\APP\a.exe" matches "c:\app\A.EXE". A process
            ' whose FileName could not be read has "" and never matches.
            If str1 = str2 Then
                Dim EndFlag As Integer = 0
                Dim TryCount As Integer = 5
                While EndFlag = 0
                    Dim myProcesses() As System.Diagnostics.Process
                    Dim MaxArray As Integer

                    ' The process is looked up again by name and id on each pass, so one that has
                    ' exited shows up as an empty array.
                    myProcesses = System.Diagnostics.Process.GetProcessesByName(ProInfo(idx2).ProcessName).Where(Function(P) P.Id = ProInfo(idx2).id).ToArray()
                    Try
                        MaxArray = UBound(myProcesses)
                    Catch Ex As Exception
                        MaxArray = -1
                        EndFlag = 1
                        TerminateApp = 0

                    End Try
                    ' The process is gone, so the result is 0 and the loop ends.
                    If MaxArray = -1 Then
                        TerminateApp = 0
                        EndFlag = -1
                    Else
                        For idx3 = 0 To MaxArray
                            ' The passes run with TryCount 5, 4, 3, 2 and 1: pass 3 kills, the
                            ' others only ask the main window to close, and each pass waits one
                            ' second. A process still present after the pass with TryCount 1 makes
                            ' the result 1.
                            If TryCount = 3 Then
                                myProcesses(idx3).Kill()
                            Else
                                myProcesses(idx3).CloseMainWindow()
                            End If
                        Next
                        Thread.Sleep(1000)
                    End If
                    TryCount -= 1
                    ' With several matching ProInfo entries, each overwrites the result, so the
                    ' last match decides what is returned.
                    If TryCount = 0 Then
                        TerminateApp = 1
                        EndFlag = -1
                    End If
                End While
            End If

        Next
    End Function
    Public Function EnumProcess() As Integer
        Dim CntNo As Integer
        Dim MaxCount As Integer
        Dim ModuleName As String
        Dim ps() As System.Diagnostics.Process
        Dim e As Exception

        ps = System.Diagnostics.Process.GetProcesses()
        ' Starts with one blank entry so ProInfo is never Nothing. An empty process list still
        ' gives TerminateApp a valid UBound of 0.
        ReDim ProInfo(0)
        ProInfo(0).FileName = ""
        ProInfo(0).id = 0
        ProInfo(0).ModuleName = ""

        Try
            MaxCount = UBound(ps)
        Catch e
            MaxCount = -1
        End Try

        ModuleName = ""

        For CntNo = 0 To MaxCount
            ReDim Preserve ProInfo(CntNo)
            ProInfo(CntNo).id = ps(CntNo).Id
            Try
                ProInfo(CntNo).ProcessName = ps(CntNo).ProcessName
            Catch e
                ProInfo(CntNo).ProcessName = ""
            End Try
            Try
                ' MainModule throws for processes the caller cannot inspect; those keep "" for
                ' ModuleName and FileName.
                ModuleName = ps(CntNo).MainModule.ModuleName
            Catch e
                ModuleName = ""
            End Try
            ProInfo(CntNo).ModuleName = ModuleName
            Try
                ModuleName = ps(CntNo).MainModule.FileName
            Catch e
                ModuleName = ""
            End Try
            ProInfo(CntNo).FileName = ModuleName
        Next
        ' Returns the highest index, not the count; -1 means no processes were listed.
        EnumProcess = MaxCount
    End Function


    Public Function DeleteUpDateFiles() As Integer
        Dim CrtCmd As String
        Dim RetDelete As Integer = 0
        Dim MaxNum As Integer
        Dim idx As Integer
        Dim DelFile As String
        Dim LogStr As String

        MaxNum = ChangeFilesIndex
        LogStr = ""

        For idx = 0 To MaxNum
            If ChangeFiles(idx).Group = NowGroup Then
                DelFile = ChangeFiles(idx).ModulePath + ChangeFiles(idx).ModuleName
                LogStr = LogStr + DelFile + vbCrLf
                ChangeFiles(idx).CopyStatus = 0

                ' Commands are trimmed and upper-cased, so " deleteFile " matches; any other
                ' command is ignored here.
                CrtCmd = StrConv(Trim(ChangeFiles(idx).Command), vbUpperCase)
                Select Case CrtCmd

                    Case "DELETEFILE"
                        Try
                            ' A missing file does not raise here, because File.Delete ignores it;
                            ' only real failures set 128.
                            File.Delete(DelFile)
                        Catch ex As Exception
                            ChangeFiles(idx).CopyStatus = 128
                            RetDelete = 1

                        End Try
                    Case "DELETEDIR"
                        Try
                            ' Deletes only the directory, not its contents; a directory that is
                            ' not empty throws and gets status 129.
                            Directory.Delete(ChangeFiles(idx).ModulePath)
                        Catch ex As Exception
                            ChangeFiles(idx).CopyStatus = 129
                            RetDelete = 1
                        End Try
                End Select
            End If
        Next
        DeleteUpDateFiles = RetDelete
    End Function

    Public Function CopyUpDateFiles() As Integer
        Dim CrtCmd As String
        Dim RetCopy As Integer
        Dim MaxNum As Integer
        Dim idx As Integer
        Dim CopyDest As String
        Dim CopySource As String
        Dim LogStr As String
        Dim CopyDirectory As String
        Dim CopyMode As Integer

        RetCopy = 0
        CopyDirectory = SourceInstallPath
        If CopyDirectory = "" Then
            CopyDirectory = System.IO.Path.GetTempPath()
        End If
        ' Every later source path is CopyDirectory + SourcePath + ModuleName. For example,
        ' "D:\Upd" with "bin" and "app.exe" gives "D:\Upd\bin\app.exe".
        CopyDirectory = AdjustPath(CopyDirectory)
        ModulePath = AdjustPath(ModulePath)
        MaxNum = ChangeFilesIndex
        LogStr = ""

        For idx = 0 To MaxNum
            If ChangeFiles(idx).Group = NowGroup Then
                CrtCmd = StrConv(Trim(ChangeFiles(idx).Command), vbUpperCase)
                CopyMode = 0
                Select Case CrtCmd
                    Case "COPY"
                        CopyMode = 1

                    Case "COPYBAK"
                        CopyMode = 2

                    Case "COPYMYSELF"
                        ' COPYMYSELF keeps CopyMode 0; its target is only recorded, and this loop
                        ' does not copy it.
                        MySelfUpdatePath = CopyDirectory + ChangeFiles(idx).SourcePath
                        MySelfUpdateName = ChangeFiles(idx).ModuleName
                End Select
                ChangeFiles(idx).CopyStatus = 0
                If CopyMode <> 0 Then
                    ChangeFiles(idx).SourcePath = AdjustPath(ChangeFiles(idx).SourcePath)
                    ChangeFiles(idx).ModulePath = AdjustPath(ChangeFiles(idx).ModulePath)
                    CopySource = CopyDirectory + ChangeFiles(idx).SourcePath + ChangeFiles(idx).ModuleName
                    CopyDest = ChangeFiles(idx).ModulePath + ChangeFiles(idx).ModuleName
                    LogStr = LogStr + CopySource + "->" + CopyDest + vbCrLf
                    ' Path "" with a full file path makes CheckFileExist test CopySource directly.
                    If CheckFileExist("", CopySource) = 0 Then
                        ChangeFiles(idx).CopyStatus = 1
                        RetCopy = 1
                    ElseIf ChangeFiles(idx).MD5 <> "" Then
                        ' Compared as strings with case intact; GetMD5File yields lowercase hex,
                        ' so a stored checksum must be lowercase too.
                        If ChangeFiles(idx).MD5 <> GetMD5File(CopySource) Then
                            ChangeFiles(idx).CopyStatus = 2
                            RetCopy = 1
                        End If

                    End If
                    ' An empty or missing target directory triggers CreateDirectory. On success,
                    ' the status and return code are restored to their values from before this
                    ' check. A missing-source or MD5 error found earlier is therefore kept.
                    If CheckFileExist(ChangeFiles(idx).ModulePath, "*.*") = 0 Then
                        Dim KeepCopyStatus As Integer

                        KeepCopyStatus = ChangeFiles(idx).CopyStatus
                        ChangeFiles(idx).CopyStatus = 3
                        Dim KeepRetCopy As Integer
                        KeepRetCopy = RetCopy
                        RetCopy = 1
                        Try
                            Directory.CreateDirectory(ChangeFiles(idx).ModulePath)

                            ChangeFiles(idx).CopyStatus = KeepCopyStatus
                            RetCopy = KeepRetCopy
                        Catch e As Exception

                        End Try
                    End If
                    If ChangeFiles(idx).CopyStatus = 0 Then
                        If CopyMode = 2 Then
                            Try
                                Dim FindHidden As Boolean

                                FindHidden = False
                                ' The ReadOnly and Hidden flags are cleared on an existing .BAK
                                ' first, because File.Copy refuses to overwrite a read-only or
                                ' hidden target.
                                If File.Exists(CopyDest & ".BAK") Then
                                    If (File.GetAttributes(CopyDest & ".BAK") And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                        File.SetAttributes(CopyDest & ".BAK", System.IO.File.GetAttributes(CopyDest & ".BAK") Xor IO.FileAttributes.ReadOnly)
                                    End If
                                    If (File.GetAttributes(CopyDest & ".BAK") And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then
                                        File.SetAttributes(CopyDest & ".BAK", File.GetAttributes(CopyDest & ".BAK") Xor IO.FileAttributes.Hidden)
                                        FindHidden = True
                                    End If
                                End If
                                ' With no current target file, no backup is made and the new file
                                ' is still copied.
                                If File.Exists(CopyDest) Then File.Copy(CopyDest, CopyDest & ".BAK", True)
                                ' Only Hidden is put back on the .BAK; ReadOnly stays cleared.
                                If FindHidden Then
                                    File.SetAttributes(CopyDest & ".BAK", File.GetAttributes(CopyDest & ".BAK") Or IO.FileAttributes.Hidden)
                                End If
                            Catch ex As Exception
                                ChangeFiles(idx).CopyStatus = 4
                                RetCopy = 1
                            End Try
                        End If
                    End If
                    ' A failed backup leaves the file as it was.
                    If ChangeFiles(idx).CopyStatus = 0 Then
                        Try
                            Dim FindHidden As Boolean

                            FindHidden = False
                            ' The same attribute handling as for the backup, applied to the target
                            ' itself so the overwrite can proceed.
                            If File.Exists(CopyDest) Then
                                If (File.GetAttributes(CopyDest) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                    File.SetAttributes(CopyDest, System.IO.File.GetAttributes(CopyDest) Xor IO.FileAttributes.ReadOnly)
                                End If
                                If (File.GetAttributes(CopyDest) And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then
                                    File.SetAttributes(CopyDest, File.GetAttributes(CopyDest) Xor IO.FileAttributes.Hidden)
                                    FindHidden = True
                                End If
                            End If
                            File.Copy(CopySource, CopyDest, True)
                            If FindHidden Then
                                File.SetAttributes(CopyDest, File.GetAttributes(CopyDest) Or IO.FileAttributes.Hidden)
                            End If
                        Catch ex As Exception
                            ChangeFiles(idx).CopyStatus = 4
                            RetCopy = 1
                        End Try
                    End If
                End If
            End If
        Next

        CopyUpDateFiles = RetCopy
    End Function
    Public Function ExecuteUpdateFile() As Integer
        Dim MaxNum As Integer
        Dim idx As Integer
        Dim ExecuteFile As String
        Dim CmdLine As String
        Dim RetExec As Integer = 0
        Dim ExecFailed As Integer

        MaxNum = ChangeFilesIndex
        For idx = 0 To MaxNum
            If ChangeFiles(idx).Group = NowGroup Then
                Select Case ChangeFiles(idx).Execute
                    Case 0
                        Continue For
                    Case 1
                        ExecuteFile = ChangeFiles(idx).ModulePath + ChangeFiles(idx).ModuleName
                        CmdLine = ChangeFiles(idx).CommandLine

                        ExecFailed = 0
                        Try
                            ' The file path and CommandLine are each wrapped in quotes.
                            ' AddChangeFiles sets CommandLine to "", so unless it is changed, an
                            ' empty quoted argument is passed.
                            Shell(Chr(34) & ExecuteFile & Chr(34) & " " & Chr(34) & CmdLine & Chr(34), vbMinimizedFocus, False, -1)
                        Catch
                            ExecFailed = 1
                        End Try
                        ' A fixed half-second pause after each non-waiting launch.
                        Thread.Sleep(500)
                        If ExecFailed = 1 Then
                            RetExec = 1
                            ChangeFiles(idx).Execute = 999
                        End If
                    Case 3
                        ExecuteFile = ChangeFiles(idx).ModulePath + ChangeFiles(idx).ModuleName
                        CmdLine = ChangeFiles(idx).CommandLine

                        ExecFailed = 0
                        Try
                            ' Waits for the program to finish, for at most 60000 ms.
                            Shell(Chr(34) & ExecuteFile & Chr(34) & " " & Chr(34) & CmdLine & Chr(34), vbMinimizedFocus, True, 60000)
                        Catch
                            ExecFailed = 1
                        End Try
                        If ExecFailed = 1 Then
                            RetExec = 1
                            ChangeFiles(idx).Execute = 999
                        End If
                    Case 2

                        If StrConv(ChangeFiles(idx).Command, vbUpperCase) = "SERVICE" Then
                            Dim ModuleName As String
                            Dim resultBool As Boolean
                            ModuleName = ChangeFiles(idx).ModuleName
                            ' Only entries whose Command is SERVICE are acted on; other mode-2
                            ' entries are skipped.
                            resultBool = Service.SetServiceStatus(ModuleName, Service.SERVICE_START)
                            If resultBool = False Then
                                RetExec = 1
                                ChangeFiles(idx).Execute = 999
                            End If
                        End If
                End Select
            End If
        Next
        ExecuteUpdateFile = RetExec

    End Function
    Public Function GetMD5File(ByVal FileName As String) As String

        'ファイルを読み込むFileStreamの作成
        Dim fs As System.IO.FileStream
        Dim orgBytes() As Byte
        Try
            fs = New System.IO.FileStream( _
                FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            'ハッシュ値を計算するbyte型配列の作成
            ReDim orgBytes(fs.Length - 1)
            ' Reads the whole file into memory in one call. An empty file gives an empty array,
            ' which is still hashed.
            fs.Read(orgBytes, 0, orgBytes.Length)

            'FileStreamを閉じる
            fs.Close()
        Catch ex As Exception
            ' Any open or read failure yields "", which callers treat as having no checksum.
            Return ""
        End Try

        'MD5CryptoServiceProviderオブジェクトを作成
        Dim md5 As New  _
            System.Security.Cryptography.MD5CryptoServiceProvider()

        'ハッシュ値を計算する
        Dim hashBytes As Byte() = md5.ComputeHash(orgBytes)

        'byte型配列を16進数の文字列に変換
        Dim stb As New System.Text.StringBuilder()
        For Each b As Byte In hashBytes
            ' "x2" gives two lowercase hex digits per byte, 32 characters for an MD5 hash.
            stb.Append(b.ToString("x2"))
        Next

        '結果を返す
        Return stb.ToString()

    End Function

    Public Function GetAppPath() As String
        ' Returns the directory without a trailing backslash.
        GetAppPath = System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
    Public Function XMLOutPut(ByVal cls As UpDateFile, ByVal FileName As String)
        Dim XmlStructure As XmlSerializer
        Dim fs As FileStream

        ' Writes public fields and properties of cls, which need not be Me. Members marked
        ' XmlIgnore, such as FoundPath, the run-time statuses and the Index properties, are left
        ' out.
        XmlStructure = New XmlSerializer(GetType(UpDateFile))
        ' File open
        fs = New FileStream(FileName, FileMode.Create)
        ' Write Xml Data
        XmlStructure.Serialize(fs, cls)
        ' File Close
        fs.Close()
    End Function
    ''' <summary>
    ''' On success cls is replaced with the loaded instance. It returns 1 when the file cannot be
    ''' opened and 2 when the XML cannot be read; in both cases cls is left as it was.
    ''' </summary>
    Public Function XMLInput(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        Dim XmlStructure As XmlSerializer
        Dim fs As FileStream
        Dim RetCode As Integer

        XmlStructure = New XmlSerializer(GetType(UpDateFile))
        RetCode = 0
        Try
            ' File open
            fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        Catch e As Exception
            RetCode = 1
            XMLInput = RetCode
            Exit Function
        End Try
        ' XML Deserialize
        Try
            ' XmlSerializer runs New first and then assigns the stored members, so ModuleName and
            ' ModulePath pass through their normalising setters.
            cls = XmlStructure.Deserialize(fs)
        Catch e As Exception
            RetCode = 2
        End Try
        ' File Close
        fs.Close()
        XMLInput = RetCode
    End Function
    Public Sub WriteLog_EU(ByVal msg)
        ' Each message is appended as its own CRLF-terminated line; the log is only kept in memory
        ' and is not serialised.
        Execute_Update_Log = Execute_Update_Log & msg & vbCrLf
    End Sub
End Class
