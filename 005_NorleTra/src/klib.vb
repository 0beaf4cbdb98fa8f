' Declares the Win32 process and version APIs and their marshalled structures, and adds helpers
' for OS platform checks, application path handling and detecting whether a named process is
' running. IsRunning uses the .NET process list, while IsRunning_old chooses between a Toolhelp
' snapshot and psapi enumeration based on the platform id that getVersion returns. GetAppPath only
' returns what has been stored in the shared MyAppPath field, so that field must be assigned
' before it is read.
Option Strict Off
Imports Microsoft.Win32
Imports System.IO

Module klib
    Public Const PROCESS_QUERY_INFORMATION As Short = 1024
    Public Const PROCESS_VM_READ As Short = 16
    Public Const MAX_PATH As Short = 260
    Public Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Public Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' Combines the standard required rights, synchronize and every process-specific right bit into
    ''' one access mask.
    ''' </summary>
    Public Const PROCESS_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &HFFF
    Public Const TH32CS_SNAPPROCESS As Integer = &H2
    Public Const hNull As Short = 0
    ''' <summary>
    ''' Shared application directory, read by GetAppPath; it stays Nothing until something assigns
    ''' it.
    ''' </summary>
    Public MyAppPath As String

    Public Declare Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal Handle As Integer) As Integer
    Public Declare Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccessas As Integer, ByVal bInheritHandle As Integer, ByVal dwProcId As Integer) As Integer
    Public Declare Function EnumProcesses Lib "psapi.dll" (ByRef lpidProcess As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Public Declare Function GetModuleFileNameExA Lib "psapi.dll" (ByVal hProcess As Integer, ByVal hModule As Integer, ByVal ModuleName As String, ByVal nSize As Integer) As Integer
    Public Declare Function EnumProcessModules Lib "psapi.dll" (ByVal hProcess As Integer, ByRef lphModule As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Public Declare Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As Integer
    Public Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
    ''' <summary>
    ''' Field order and fixed string length mirror the native layout: five 4-byte integers plus 128
    ''' characters give the 148 that callers put in dwOSVersionInfoSize.
    ''' </summary>
    Public Structure OSVERSIONINFO
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public szCSDVersion As String
    End Structure
    ''' <summary>
    ''' Mirrors the native snapshot entry, with the executable name held in a fixed
    ''' MAX_PATH-character buffer.
    ''' </summary>
    Public Structure PROCESSENTRY32
        Public dwSize As Integer
        Public cntUsage As Integer
        Public th32ProcessID As Integer
        Public th32DefaultHeapID As Integer
        Public th32ModuleID As Integer
        Public cntThreads As Integer
        Public th32ParentProcessID As Integer
        Public pcPriClassBase As Integer
        Public dwFlags As Integer
        <VBFixedString(MAX_PATH), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Public szExeFile As String
    End Structure
    ''' <summary>
    ''' Drops exactly one trailing character, so the input must contain at least one character.
    ''' </summary>
    Public Function StrZToStr(ByRef s As String) As String
        StrZToStr = Microsoft.VisualBasic.Left(s, Len(s) - 1)
    End Function
    ''' <summary>
    ''' Returns dwPlatformId, which IsRunning_old compares against 1 and 2 to pick an enumeration
    ''' method.
    ''' </summary>
    Public Function getVersion() As Integer
        Dim osinfo As OSVERSIONINFO
        ' GetVersionExA reads this size field to see which structure it was given, so it must be
        ' set before the call.
        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        GetVersionExA(osinfo)
        getVersion = osinfo.dwPlatformId
    End Function
    ''' <summary>
    ''' Same query as getVersion, but also returns the major version through OsExt.
    ''' </summary>
    Public Function getVersion_Ex(ByRef OsExt As Integer) As Integer
        Dim osinfo As OSVERSIONINFO
        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        GetVersionExA(osinfo)
        OsExt = osinfo.dwMajorVersion
        getVersion_Ex = osinfo.dwPlatformId
    End Function
    ''' <summary>
    ''' Returns 1 for any Win32Windows platform, NT 4.x or NT 5.0, and 0 otherwise; for example, XP
    ''' reports 5.1, has no matching case and returns 0. ExStr is filled in but does not affect the
    ''' result.
    ''' </summary>
    Public Function IsUnderWindows2000() As Integer
        Dim Rtn As Integer = 0
        Dim os As OperatingSystem = System.Environment.OSVersion
        Dim ExStr As String = "不明"
        Select Case os.Platform
            Case PlatformID.Win32Windows
                Rtn = 1
                If os.Version.Major = 4 Then ' 95,98,Me
                    Select Case os.Version.Minor
                        Case 0 : ExStr = "Windows 95"
                        Case 10 : ExStr = "Windows 98"
                        Case 90 : ExStr = "Windows Me"
                    End Select
                End If
            Case PlatformID.Win32NT
                'もし、NT4の場合.
                If os.Version.Major = 4 Then
                    Rtn = 1
                    ExStr = "Windows NT 4.0"
                    ' もし、Windows2000の場合
                ElseIf os.Version.Major = 5 Then
                    Select Case os.Version.Minor
                        Case 0
                            Rtn = 1
                            ExStr = "Windows 2000"
                        Case 1
                            ExStr = "Windows XP"
                        Case 2
                            ExStr = "Windows Server 2003"
                    End Select
                End If
        End Select
        IsUnderWindows2000 = Rtn
    End Function

#Region "パス"
    ''' <summary>
    ''' Gives the directory of the running assembly's file, taken from its full location.
    ''' </summary>
    Public Function GetAppPath_init() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
    Public Function GetAppPath() As String
        Return MyAppPath
    End Function
    ''' <summary>
    ''' Appends a backslash only if the path is non-empty and does not already end in one; for
    ''' example, "C:\data" becomes "C:\data\", and "" is returned unchanged.
    ''' </summary>
    Public Function AdjustPath(ByVal EntPath As String) As String
        Dim PathLen As Integer
        PathLen = Len(EntPath)
        If PathLen <> 0 Then
            If Mid(EntPath, PathLen, 1) <> "\" Then EntPath &= "\"
        End If
        Return EntPath
    End Function
#End Region
    Public Function GetAppName() As String
        Return Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
    ''' <summary>
    ''' Does a case-insensitive substring match against each process name, so "note" matches
    ''' "notepad". Exceptions from individual processes are ignored, and the scan continues after a
    ''' match.
    ''' </summary>
    Public Function IsRunning(ByRef Process As String) As Boolean
        Dim Rtn As Boolean = False
        For Each Proc As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
            Try
                If InStr(1, UCase(Proc.ProcessName), UCase(Process)) > 0 Then
                    Rtn = True
                End If
            Catch ex As Exception

            End Try
        Next
        IsRunning = Rtn
    End Function
    Public Function IsRunning_old(ByRef Process As String) As Boolean
        On Error Resume Next 'エラーハンドラ･オン
        Dim i, ProcessCount, hObject, HasEntry As Integer, Ret As Integer
        Dim IsRunningFlag As Boolean = False
        Dim ExeName As String
        Dim ModuleHandles(200) As Integer
        Dim cbReturned As Integer, cbNeeded As Integer, sBuffer As String, BufSize As Integer
        Dim ProcEntry As PROCESSENTRY32, ProcessIds() As Integer

        Select Case getVersion()
            Case 1      '95/98 System
                hObject = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
                If hObject = 0 Then
                    IsRunning_old = IsRunningFlag : Exit Function
                End If

                ' Process32First needs dwSize set to the structure size before it fills the entry.
                ProcEntry.dwSize = Len(ProcEntry) : HasEntry = Process32First(hObject, ProcEntry)
                ' Walks every snapshot entry and raises the flag on any case-insensitive substring
                ' match with the executable name.
                Do While HasEntry
                    ExeName = StrZToStr(ProcEntry.szExeFile)
                    If InStr(1, UCase(ExeName), UCase(Process)) > 0 Then IsRunningFlag = True
                    HasEntry = Process32Next(hObject, ProcEntry)
                Loop

                hObject = CloseHandle(hObject)
                IsRunning_old = IsRunningFlag
            Case 2      '2000/XP/2003 System
                ' The loop body always runs before cbReturned is tested, so its starting value is
                ' overwritten by the first call.
                BufSize = 8 : cbReturned = 96
                Do
                    ' Buffers go 16, 32, 64, and so on, bytes; the loop stops once fewer bytes
                    ' come back than were offered, which means every ID fit.
                    BufSize = BufSize * 2
                    ' BufSize / 4 slots from index 1, e.g. 16 bytes gives indexes 0..4 with IDs
                    ' written to 1..4.
                    ReDim ProcessIds(BufSize / 4)
                    Ret = EnumProcesses(ProcessIds(1), BufSize, cbReturned)
                Loop Until cbReturned < BufSize

                ' Each process ID takes 4 bytes, so 40 bytes returned means IDs in slots 1 through
                ' 10.
                ProcessCount = cbReturned / 4
                For i = 1 To ProcessCount
                    hObject = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, ProcessIds(i))
                    If hObject <> 0 Then
                        ' The first module handle returned is the process's executable, and its
                        ' file name is what gets compared.
                        Ret = EnumProcessModules(hObject, ModuleHandles(1), 200, cbNeeded)
                        If Ret <> 0 Then
                            sBuffer = Space(MAX_PATH)
                            BufSize = MAX_PATH
                            Ret = GetModuleFileNameExA(hObject, ModuleHandles(1), sBuffer, BufSize)
                            ' GetModuleFileNameExA returns the number of characters copied, so
                            ' Left trims the space-filled buffer to the actual path before the
                            ' match.
                            If InStr(1, UCase(Microsoft.VisualBasic.Left(sBuffer, Ret)), UCase(Process)) > 0 Then IsRunningFlag = True
                        End If
                    End If
                    Ret = CloseHandle(hObject)
                Next
                IsRunning_old = IsRunningFlag
        End Select
    End Function
End Module
